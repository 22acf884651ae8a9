' Serializes four child collections of an engagement into an existing XML request document:
' request SLAs, the single revenue recognition record, split billing rules and fixed fee split
' billing overrides. Each private routine looks up its own section element under the root
' "engagement" element of xmlDoc and appends children to it, so the caller must build that
' skeleton first. Because each routine touches only its own section, they do not depend on one
' another's order. All four share one error pattern: a clone of mCPEx gathers the section's log, a
' failure sets error -843 on mCPEx with a section label, and the Finally block merges the clone
' back into mCPEx and writes its logs. References to other records are emitted through
' COMUtility.CreateElementsForIdentityField, and every generated row or record ends with an action
' element built from Action.IsProcessed.
Imports System.Collections.Generic
Imports System.Linq
Imports Albezo.Base.BusinessBase
Imports System.Runtime.InteropServices
Imports System.Xml.Linq

Partial Public Class ApiEngagement
    Inherits APIEntityBase
    Implements IEngagementBase

#Region " Methods "

    ''' <summary>
    ''' This function gets the request sla nodes.
    ''' </summary>
    Private Sub GetRequestSLANodes(ByVal xmlDoc As XElement, ByRef oEngagement As ApiEngagement)
        ' Builds one engagementrequestsla element for each entry of oEngagement.EngRequestSLAs and
        ' appends them to the engagementrequestslas section in list order. The SLA objects are
        ' only read here; nothing in oEngagement is changed by this routine.
        Dim oXmlElement As XElement, oNode As XElement, oRequestSLANode As XElement
        Dim iRowCount As Integer
        ' The three identity strings are shared by the engagement, priority and product fields of
        ' every row. That is why each lookup below assigns all three strings in both branches:
        ' without the Else branches, a previous field's or previous row's values would leak into
        ' the next identity element.
        Dim sIdentityID As String = String.Empty
        Dim sIdentityName As String = String.Empty
        Dim sIdentityAlternateName As String = String.Empty
        Dim oRequestSLAs As List(Of ApiEngRequestSLA)
        ' rowError is a per-call clone of mCPEx. The section's log and any exception are gathered
        ' on it, and it is merged back into mCPEx only in the Finally block, on success and
        ' failure alike.
        Dim rowError As ApiException = Me.mCPEx.Clone()
        rowError.SetSource(New System.Diagnostics.StackFrame)

        Try
            rowError.SetLogs(Base.UIBase.CPLogLevelType.Debug, "Load request sla collection.", "[GetRequestSLANodes]")

            ' Requires xmlDoc to already contain engagement/engagementrequestslas. If either
            ' element is missing, Element returns Nothing and the first Add on oNode throws.
            ' Control then goes to the Catch, which reports error -843; the section is not created
            ' here.
            oNode = xmlDoc.Element("engagement").Element("engagementrequestslas")
            oRequestSLAs = New List(Of ApiEngRequestSLA)

            'Load the collection.
            oRequestSLAs = oEngagement.EngRequestSLAs

            'Create the request sla nodes.
            If Not oRequestSLAs Is Nothing AndAlso oRequestSLAs.Count > 0 Then
                ' A Nothing or empty collection skips the loop entirely and leaves the section
                ' exactly as it was found.
                For Each oRequestSLA As ApiEngRequestSLA In oRequestSLAs
                    oRequestSLANode = New XElement("engagementrequestsla")

                    'Add bypassmetadatacheck element
                    oXmlElement = New XElement("bypassmetadatacheck")
                    ' bypassmetadatacheck is written with an empty value once in every row,
                    ' whatever the SLA holds.
                    oXmlElement.Value = String.Empty
                    oRequestSLANode.Add(oXmlElement)
                    oXmlElement = Nothing

                    'Add engagementslaid element
                    oXmlElement = New XElement("engagementslaid")
                    ' The SLA's own id goes through COMUtility.ValidatedId with both flags False,
                    ' as most id fields in this file do, rather than being written as raw text.
                    oXmlElement.Value = COMUtility.ValidatedId(oRequestSLA.EngagementSLAId, False, False)
                    oRequestSLANode.Add(oXmlElement)
                    oXmlElement = Nothing

                    'Add engagement element
                    If COMUtility.DBNull2Nothing(oRequestSLA.Engagement) IsNot Nothing Then
                        sIdentityID = oRequestSLA.Engagement.Id.ToString()
                        sIdentityName = oRequestSLA.Engagement.Name.ToString()
                        sIdentityAlternateName = oRequestSLA.Engagement.AlternateName.ToString()
                    Else
                        sIdentityID = String.Empty
                        sIdentityName = String.Empty
                        sIdentityAlternateName = String.Empty
                    End If
                    ' The identity element is added whether or not the reference exists. As a
                    ' result, every row always carries engagement, priority and product elements,
                    ' possibly with empty values.
                    oXmlElement = COMUtility.CreateElementsForIdentityField("engagement", sIdentityID, sIdentityName, sIdentityAlternateName)
                    oRequestSLANode.Add(oXmlElement)

                    'Add by24x7 elements
                    oXmlElement = New XElement("by24x7")
                    ' Properties assigned without ToString, like this one, rely on Visual Basic's
                    ' implicit conversion to String whenever they are not already strings.
                    oXmlElement.Value = oRequestSLA.By24x7
                    oRequestSLANode.Add(oXmlElement)
                    oXmlElement = Nothing

                    'Add createdby element
                    oXmlElement = New XElement("createdbyid")
                    ' The created-by id is the ActionPerson id of the SLA's own CreatedBy, not the
                    ' engagement's. A missing CreatedBy still produces a createdbyid element, left
                    ' empty.
                    If COMUtility.DBNull2Nothing(oRequestSLA.CreatedBy) IsNot Nothing Then
                        oXmlElement.Value = COMUtility.ValidatedId(oRequestSLA.CreatedBy.ActionPerson.Id.ToString, False, False)
                    Else
                        oXmlElement.Value = ""
                    End If
                    oRequestSLANode.Add(oXmlElement)
                    oXmlElement = Nothing

                    'Add effectivedate elements
                    oXmlElement = New XElement("effectivedate")
                    ' ToShortDateString formats with the current thread culture, so the same date
                    ' can produce different text under different regional settings. Unlike
                    ' rrafterdate in GetRevRecNode, no unset-date check is made here.
                    oXmlElement.Value = oRequestSLA.EffectiveDate.ToShortDateString()
                    oRequestSLANode.Add(oXmlElement)
                    oXmlElement = Nothing

                    'Add endday elements
                    oXmlElement = New XElement("endday")
                    oXmlElement.Value = oRequestSLA.EndDay.ToString()
                    oRequestSLANode.Add(oXmlElement)
                    oXmlElement = Nothing

                    'Add endtime elements
                    oXmlElement = New XElement("endtime")
                    oXmlElement.Value = oRequestSLA.EndTime
                    oRequestSLANode.Add(oXmlElement)
                    oXmlElement = Nothing

                    'Add escalationhours elements
                    oXmlElement = New XElement("escalationhours")
                    oXmlElement.Value = oRequestSLA.EscalationHours.ToString()
                    oRequestSLANode.Add(oXmlElement)
                    oXmlElement = Nothing

                    'Add expirydate elements
                    oXmlElement = New XElement("expirydate")
                    ' The expiry date follows the same culture-dependent short format as the
                    ' effective date, also with no check for an unset value.
                    oXmlElement.Value = oRequestSLA.ExpiryDate.ToShortDateString()
                    oRequestSLANode.Add(oXmlElement)
                    oXmlElement = Nothing

                    'Add invoiced elements
                    oXmlElement = New XElement("invoiced")
                    oXmlElement.Value = oRequestSLA.Invoiced
                    oRequestSLANode.Add(oXmlElement)
                    oXmlElement = Nothing

                    'Add license elements
                    oXmlElement = New XElement("license")
                    oXmlElement.Value = oRequestSLA.License
                    oRequestSLANode.Add(oXmlElement)
                    oXmlElement = Nothing

                    'Add onsite elements
                    oXmlElement = New XElement("onsite")
                    oXmlElement.Value = oRequestSLA.Onsite
                    oRequestSLANode.Add(oXmlElement)
                    oXmlElement = Nothing

                    'Add priority
                    If COMUtility.DBNull2Nothing(oRequestSLA.Priority) IsNot Nothing Then
                        sIdentityID = oRequestSLA.Priority.Id.ToString()
                        sIdentityName = oRequestSLA.Priority.Name.ToString()
                        sIdentityAlternateName = oRequestSLA.Priority.AlternateName.ToString()
                    Else
                        sIdentityID = String.Empty
                        sIdentityName = String.Empty
                        sIdentityAlternateName = String.Empty
                    End If
                    oXmlElement = COMUtility.CreateElementsForIdentityField("priority", sIdentityID, sIdentityName, sIdentityAlternateName)
                    oRequestSLANode.Add(oXmlElement)

                    'Add product
                    If COMUtility.DBNull2Nothing(oRequestSLA.Product) IsNot Nothing Then
                        sIdentityID = oRequestSLA.Product.Id.ToString()
                        sIdentityName = oRequestSLA.Product.Name.ToString()
                        sIdentityAlternateName = oRequestSLA.Product.AlternateName.ToString()
                    Else
                        sIdentityID = String.Empty
                        sIdentityName = String.Empty
                        sIdentityAlternateName = String.Empty
                    End If
                    oXmlElement = COMUtility.CreateElementsForIdentityField("product", sIdentityID, sIdentityName, sIdentityAlternateName)
                    oRequestSLANode.Add(oXmlElement)

                    'Add requesttype elements
                    oXmlElement = New XElement("requesttype")
                    oXmlElement.Value = oRequestSLA.RequestType
                    oRequestSLANode.Add(oXmlElement)
                    oXmlElement = Nothing

                    'Add requesttypename elements
                    oXmlElement = New XElement("requesttypename")
                    oXmlElement.Value = oRequestSLA.RequestTypeName
                    oRequestSLANode.Add(oXmlElement)
                    oXmlElement = Nothing

                    'Add resolutionhours elements
                    oXmlElement = New XElement("resolutionhours")
                    ' The resolution and response hours are written using ToString with no format
                    ' argument, so their text is the values' default string form.
                    oXmlElement.Value = oRequestSLA.ResolutionHours.ToString()
                    oRequestSLANode.Add(oXmlElement)
                    oXmlElement = Nothing

                    'Add responsehours elements
                    oXmlElement = New XElement("responsehours")
                    oXmlElement.Value = oRequestSLA.ResponseHours.ToString()
                    oRequestSLANode.Add(oXmlElement)
                    oXmlElement = Nothing

                    'Add startday elements
                    oXmlElement = New XElement("startday")
                    oXmlElement.Value = oRequestSLA.StartDay.ToString()
                    oRequestSLANode.Add(oXmlElement)
                    oXmlElement = Nothing

                    'Add starttime elements
                    oXmlElement = New XElement("starttime")
                    oXmlElement.Value = oRequestSLA.StartTime
                    oRequestSLANode.Add(oXmlElement)
                    oXmlElement = Nothing

                    'Add timezone elements
                    oXmlElement = New XElement("timezone")
                    oXmlElement.Value = oRequestSLA.TimeZone
                    oRequestSLANode.Add(oXmlElement)
                    oXmlElement = Nothing

                    'Add timezonename elements
                    oXmlElement = New XElement("timezonename")
                    oXmlElement.Value = oRequestSLA.TimeZoneName
                    oRequestSLANode.Add(oXmlElement)
                    oXmlElement = Nothing

                    'Add updatedby element
                    oXmlElement = New XElement("updatedbyid")
                    ' Updated-by mirrors created-by: the SLA's own UpdatedBy is used, and an empty
                    ' updatedbyid element is written when it is missing.
                    If COMUtility.DBNull2Nothing(oRequestSLA.UpdatedBy) IsNot Nothing Then
                        oXmlElement.Value = COMUtility.ValidatedId(oRequestSLA.UpdatedBy.ActionPerson.Id.ToString, False, False)
                    Else
                        oXmlElement.Value = ""
                    End If
                    oRequestSLANode.Add(oXmlElement)
                    oXmlElement = Nothing

                    'Add the action element.
                    oXmlElement = New XElement("action")
                    ' CInt turns Action.IsProcessed into an Integer, and assigning that to Value
                    ' stores its decimal text. Every row in this routine gets the same action
                    ' value.
                    oXmlElement.Value = CInt(Action.IsProcessed)
                    oRequestSLANode.Add(oXmlElement)
                    oXmlElement = Nothing

                    ' The row is attached only after all its children are built. If an exception
                    ' occurs partway through a row, that row is left out, but rows appended in
                    ' earlier iterations remain in the document.
                    oNode.Add(oRequestSLANode)
                    iRowCount += 1
                Next
            End If

        Catch ex As Exception
            ' Error -843 is shared by all four routines in this file, so only the bracketed label
            ' tells the failing section apart.
            mCPEx.SetError(-843, "[Engagement Request SLAS]", True, "")
            rowError.CopyError(ex, True)

        Finally
            ' This runs on both success and failure, so the debug entry from SetLogs and any
            ' captured exception always reach mCPEx and the log output.
            mCPEx.CopyError(rowError, False)
            rowError.WriteLogs(False)
            rowError = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' This function creates the XMLNode for revenue Rec.
    ''' </summary>
    Private Sub GetRevRecNode(ByVal xmlDoc As XElement, ByRef oEngagement As ApiEngagement)
        ' Fills the engagementrevrec section from the single ApiEngRevRec in
        ' oEngagement.EngRevRec. There is no per-row wrapper element: the fields are added
        ' directly as children of the section.
        Dim oXmlElement As XElement
        Dim oNode As XElement
        Dim rowError As ApiException = Me.mCPEx.Clone()
        rowError.SetSource(New System.Diagnostics.StackFrame)
        Dim oRevRec As ApiEngRevRec = New ApiEngRevRec()

        Try
            rowError.SetLogs(Base.UIBase.CPLogLevelType.Debug, "Load revenue rec collection.", "[GetRevRecNodes]")

            ' The same precondition as the other routines applies: without
            ' engagement/engagementrevrec in xmlDoc, the first Add throws and error -843 is
            ' reported.
            oNode = xmlDoc.Element("engagement").Element("engagementrevrec")

            'Load the collection.
            oRevRec = oEngagement.EngRevRec

            ' When EngRevRec is Nothing, the section is left unchanged and no action element is
            ' written for it.
            If Not oRevRec Is Nothing Then

                'Set the engagement id i.e this is dependent id for parent update call.
                oRevRec.EngagementId = oEngagement.EngagementId

                'Add bypassmetadatacheck element
                oXmlElement = New XElement("bypassmetadatacheck")
                oXmlElement.Value = String.Empty
                oNode.Add(oXmlElement)
                oXmlElement = Nothing

                'Add costcentertype elements
                oXmlElement = New XElement("costcentertype")
                oXmlElement.Value = oRevRec.CostCenterType
                oNode.Add(oXmlElement)
                oXmlElement = Nothing

                'Add createdby element
                oXmlElement = New XElement("createdbyid")
                If COMUtility.DBNull2Nothing(oRevRec.CreatedBy) IsNot Nothing Then
                    ' The rev rec's created-by id is written as the plain Id text, without the
                    ' COMUtility.ValidatedId call used by the other routines.
                    oXmlElement.Value = oRevRec.CreatedBy.ActionPerson.Id.ToString
                Else
                    oXmlElement.Value = ""
                End If
                oNode.Add(oXmlElement)
                oXmlElement = Nothing

                'Add crgltime element
                oXmlElement = COMUtility.CreateElementsForIdentityField("crgltime", oRevRec.CRGLTime.ToString(), String.Empty, "")
                oNode.Add(oXmlElement)
                oXmlElement = Nothing

                'Add drgltime element
                oXmlElement = COMUtility.CreateElementsForIdentityField("drgltime", oRevRec.DRGLTime.ToString(), String.Empty, "")
                oNode.Add(oXmlElement)
                oXmlElement = Nothing

                'Add engagement element
                oXmlElement = COMUtility.CreateElementsForIdentityField("engagement", oRevRec.EngagementId.ToString(), String.Empty, "")
                oNode.Add(oXmlElement)
                oXmlElement = Nothing

                'Add lm elements
                oXmlElement = New XElement("lm")
                oXmlElement.Value = oRevRec.LM.ToString()
                oNode.Add(oXmlElement)
                oXmlElement = Nothing

                'Add revrecmethod elements
                oXmlElement = New XElement("revrecmethod")
                oXmlElement.Value = oRevRec.RevRecMethod.ToString()
                oNode.Add(oXmlElement)
                oXmlElement = Nothing

                'Add rraf elements
                oXmlElement = New XElement("rraf")
                oXmlElement.Value = oRevRec.RRAF.ToString()
                oNode.Add(oXmlElement)
                oXmlElement = Nothing

                'Add rrafterdate elements
                oXmlElement = New XElement("rrafterdate")
                ' An unset RRAfterDate keeps its default of Date.MinValue and fails the
                ' greater-than test. In that case the rrafterdate element is still added, but left
                ' empty. Any later date is written in the current culture's short date form.
                If oRevRec.RRAfterDate > Date.MinValue Then
                    oXmlElement.Value = oRevRec.RRAfterDate.ToShortDateString()
                End If
                oNode.Add(oXmlElement)
                oXmlElement = Nothing

                'Add rrchg elements
                oXmlElement = New XElement("rrchg")
                ' The rrchg, rrdel, rrexpchg, rron and rrtimechg values are assigned directly,
                ' without ToString, relying on implicit conversion to String.
                oXmlElement.Value = oRevRec.RRChg
                oNode.Add(oXmlElement)
                oXmlElement = Nothing

                'Add rrdel elements
                oXmlElement = New XElement("rrdel")
                oXmlElement.Value = oRevRec.RRDel
                oNode.Add(oXmlElement)
                oXmlElement = Nothing

                'Add rrexpchg elements
                oXmlElement = New XElement("rrexpchg")
                oXmlElement.Value = oRevRec.RRExpChg
                oNode.Add(oXmlElement)
                oXmlElement = Nothing

                'Add rron elements
                oXmlElement = New XElement("rron")
                oXmlElement.Value = oRevRec.RROn
                oNode.Add(oXmlElement)
                oXmlElement = Nothing

                'Add rrtimechg elements
                oXmlElement = New XElement("rrtimechg")
                oXmlElement.Value = oRevRec.RRTimeChg
                oNode.Add(oXmlElement)
                oXmlElement = Nothing

                'Add totrev elements
                oXmlElement = New XElement("totrev")
                oXmlElement.Value = oRevRec.TotRev.ToString()
                oNode.Add(oXmlElement)
                oXmlElement = Nothing

                'Add updatedby element
                oXmlElement = New XElement("updatedbyid")
                If COMUtility.DBNull2Nothing(oRevRec.UpdatedBy) IsNot Nothing Then
                    ' As with created-by, the updated-by id is written as raw Id text, and an
                    ' empty element is written when UpdatedBy is missing.
                    oXmlElement.Value = oRevRec.UpdatedBy.ActionPerson.Id.ToString
                Else
                    oXmlElement.Value = ""
                End If
                oNode.Add(oXmlElement)
                oXmlElement = Nothing

                'Add the action element.
                oXmlElement = New XElement("action")
                ' The action element closes the record with the same Action.IsProcessed value used
                ' by the other routines.
                oXmlElement.Value = CInt(Action.IsProcessed)
                oNode.Add(oXmlElement)
                oXmlElement = Nothing

            End If

        Catch ex As Exception
            ' The label identifies the revenue rec section, since the -843 code is shared with the
            ' other routines.
            mCPEx.SetError(-843, "[Engagement Revenue Recs]", True, "")
            rowError.CopyError(ex, True)

        Finally
            ' This only drops the local reference. The object stays reachable through
            ' oEngagement.EngRevRec, still carrying the EngagementId set above.
            oRevRec = Nothing
            mCPEx.CopyError(rowError, False)
            rowError.WriteLogs(False)
            rowError = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' This function gets the split billing rule.
    ''' </summary>
    Private Sub GetSplitBillingRuleNodes(ByVal xmlDoc As XElement, ByRef oEngagement As ApiEngagement)
        ' Writes one mainengagement element into the engagementsplitbillingrules section, followed
        ' by one engagementsplitbillingrule element for each rule, in list order.
        Dim oXmlElement As XElement, oNode As XElement, oSplitRuleNode As XElement
        Dim iRowCount As Integer
        ' bMainEng makes mainengagement a one-time write, taken from the first rule only; later
        ' rules' MainEngagement values are never read. For three rules, the section gains four
        ' children: mainengagement first, then the three rule elements.
        Dim bMainEng As Boolean = False
        Dim sIdentityID As String = String.Empty
        Dim sIdentityName As String = String.Empty
        Dim sIdentityAlternateName As String = String.Empty
        Dim oSplitBillingRules As List(Of ApiEngSplitBillingRule)
        Dim rowError As ApiException = Me.mCPEx.Clone()
        rowError.SetSource(New System.Diagnostics.StackFrame)

        Try
            rowError.SetLogs(Base.UIBase.CPLogLevelType.Debug, "Load split billing role collection.", "[GetSplitBillingRuleNodes]")

            ' As elsewhere, a missing engagement or engagementsplitbillingrules element makes the
            ' first Add throw, and the routine reports -843.
            oNode = xmlDoc.Element("engagement").Element("engagementsplitbillingrules")
            oSplitBillingRules = New List(Of ApiEngSplitBillingRule)
            'Load the collection.
            oSplitBillingRules = oEngagement.EngSplitBillingRules

            'Create the split billing rules nodes.
            If Not oSplitBillingRules Is Nothing AndAlso oSplitBillingRules.Count > 0 Then
                For Each oSplitBillingRule As ApiEngSplitBillingRule In oSplitBillingRules

                    ' If the first rule has no MainEngagement, an empty mainengagement is written
                    ' and the flag is still set. A later rule that does have one therefore never
                    ' replaces it.
                    If Not bMainEng Then
                        If COMUtility.DBNull2Nothing(oSplitBillingRule.MainEngagement) IsNot Nothing Then
                            sIdentityID = oSplitBillingRule.MainEngagement.Id.ToString()
                            sIdentityName = oSplitBillingRule.MainEngagement.Name.ToString()
                            sIdentityAlternateName = oSplitBillingRule.MainEngagement.AlternateName.ToString()
                        Else
                            sIdentityID = String.Empty
                            sIdentityName = String.Empty
                            sIdentityAlternateName = String.Empty
                        End If
                        oXmlElement = COMUtility.CreateElementsForIdentityField("mainengagement", sIdentityID, sIdentityName, sIdentityAlternateName)
                        ' mainengagement is added to the section itself, not to a rule node, so it
                        ' sits as a sibling placed before the rule elements.
                        oNode.Add(oXmlElement)
                        oXmlElement = Nothing

                        bMainEng = True
                    End If

                    oSplitRuleNode = New XElement("engagementsplitbillingrule")

                    'Add splitEngagementId element
                    oXmlElement = New XElement("splitengagementid")
                    ' The split engagement id is validated the same way as the SLA's id in
                    ' GetRequestSLANodes.
                    oXmlElement.Value = COMUtility.ValidatedId(oSplitBillingRule.SplitEngagementId, False, False)
                    oSplitRuleNode.Add(oXmlElement)
                    oXmlElement = Nothing

                    'Add createdby element
                    oXmlElement = New XElement("createdbyid")
                    ' Created-by and updated-by in this routine come from the parent engagement,
                    ' not from the rule. Every rule row therefore carries the same two ids, or the
                    ' same empty values when the engagement has none.
                    If COMUtility.DBNull2Nothing(oEngagement.CreatedBy) IsNot Nothing Then
                        oXmlElement.Value = COMUtility.ValidatedId(oEngagement.CreatedBy.ActionPerson.Id.ToString, False, False)
                    Else
                        oXmlElement.Value = ""
                    End If
                    oSplitRuleNode.Add(oXmlElement)
                    oXmlElement = Nothing

                    ' Customer and maincontact use the shared identity strings, with both branches
                    ' assigning all three so that nothing carries over from the mainengagement
                    ' lookup or from the previous rule.
                    If COMUtility.DBNull2Nothing(oSplitBillingRule.Customer) IsNot Nothing Then
                        sIdentityID = oSplitBillingRule.Customer.Id.ToString()
                        sIdentityName = oSplitBillingRule.Customer.Name.ToString()
                        sIdentityAlternateName = oSplitBillingRule.Customer.AlternateName.ToString()
                    Else
                        sIdentityID = String.Empty
                        sIdentityName = String.Empty
                        sIdentityAlternateName = String.Empty
                    End If
                    oXmlElement = COMUtility.CreateElementsForIdentityField("customer", sIdentityID, sIdentityName, sIdentityAlternateName)
                    oSplitRuleNode.Add(oXmlElement)
                    oXmlElement = Nothing

                    If COMUtility.DBNull2Nothing(oSplitBillingRule.MainContact) IsNot Nothing Then
                        sIdentityID = oSplitBillingRule.MainContact.Id.ToString()
                        sIdentityName = oSplitBillingRule.MainContact.Name.ToString()
                        sIdentityAlternateName = oSplitBillingRule.MainContact.AlternateName.ToString()
                    Else
                        sIdentityID = String.Empty
                        sIdentityName = String.Empty
                        sIdentityAlternateName = String.Empty
                    End If
                    oXmlElement = COMUtility.CreateElementsForIdentityField("maincontact", sIdentityID, sIdentityName, sIdentityAlternateName)
                    oSplitRuleNode.Add(oXmlElement)
                    oXmlElement = Nothing

                    'Add percentage element
                    oXmlElement = New XElement("percentage")
                    ' Percentage is written using ToString with no format argument, giving its
                    ' default string form.
                    oXmlElement.Value = oSplitBillingRule.Percentage.ToString
                    oSplitRuleNode.Add(oXmlElement)
                    oXmlElement = Nothing

                    'Add updatedby element
                    oXmlElement = New XElement("updatedbyid")
                    If COMUtility.DBNull2Nothing(oEngagement.UpdatedBy) IsNot Nothing Then
                        oXmlElement.Value = COMUtility.ValidatedId(oEngagement.UpdatedBy.ActionPerson.Id.ToString, False, False)
                    Else
                        oXmlElement.Value = ""
                    End If
                    oSplitRuleNode.Add(oXmlElement)
                    oXmlElement = Nothing

                    'Add the action element.
                    oXmlElement = New XElement("action")
                    ' Every rule row gets the same action value, converted from Action.IsProcessed
                    ' as in the other routines.
                    oXmlElement.Value = CInt(Action.IsProcessed)
                    oSplitRuleNode.Add(oXmlElement)
                    oXmlElement = Nothing

                    ' As in the SLA routine, a failure while building a rule drops only that rule;
                    ' rules and the mainengagement element appended before it stay in the section.
                    oNode.Add(oSplitRuleNode)
                    iRowCount += 1
                Next
            End If

        Catch ex As Exception
            ' The label names this section in the shared -843 error.
            mCPEx.SetError(-843, "[Engagement Split Billing Roles]", True, "")
            rowError.CopyError(ex, True)

        Finally
            ' The clone is merged into mCPEx and its logs written whether the loop finished or
            ' threw.
            mCPEx.CopyError(rowError, False)
            rowError.WriteLogs(False)
            rowError = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' This function gets the fixed fee split billing override.
    ''' </summary>
    Private Sub GetFFSplitBillingOverrideNodes(ByVal xmlDoc As XElement, ByRef oEngagement As ApiEngagement)
        ' Follows the split billing rule layout: one mainengagement taken from the first override,
        ' then one engagementfixedfeesplitbilloverride element for each entry of
        ' EngFFSplitBillOverrides. Each row additionally carries engagementfixedfee, splitbyamount
        ' and amount elements.
        Dim oXmlElement As XElement, oNode As XElement, oFFSplitNode As XElement
        Dim iRowCount As Integer
        ' This flag is local to the call, so each call writes its own single mainengagement
        ' element, independent of GetSplitBillingRuleNodes.
        Dim bMainEng As Boolean = False
        Dim sIdentityID As String = String.Empty
        Dim sIdentityName As String = String.Empty
        Dim sIdentityAlternateName As String = String.Empty
        Dim oSplitBillingRules As List(Of ApiEngFixedFeeSplitBillOverride)
        Dim rowError As ApiException = Me.mCPEx.Clone()
        rowError.SetSource(New System.Diagnostics.StackFrame)

        Try
            rowError.SetLogs(Base.UIBase.CPLogLevelType.Debug, "Load split billing role collection.", "[GetFFSplitBillingOverrideNodes]")

            ' Requires the engagementfixedfeesplitbilloverrides section to exist under engagement;
            ' otherwise the first Add throws and -843 is reported.
            oNode = xmlDoc.Element("engagement").Element("engagementfixedfeesplitbilloverrides")
            oSplitBillingRules = New List(Of ApiEngFixedFeeSplitBillOverride)
            'Load the collection.
            oSplitBillingRules = oEngagement.EngFFSplitBillOverrides

            'Create the Fixed fee split billing override nodes.
            If Not oSplitBillingRules Is Nothing AndAlso oSplitBillingRules.Count > 0 Then
                For Each oSplitBillingRule As ApiEngFixedFeeSplitBillOverride In oSplitBillingRules

                    ' Only the first override's MainEngagement is consulted. If it is missing, an
                    ' empty mainengagement is written and the flag is still set.
                    If Not bMainEng Then
                        If COMUtility.DBNull2Nothing(oSplitBillingRule.MainEngagement) IsNot Nothing Then
                            sIdentityID = oSplitBillingRule.MainEngagement.Id.ToString()
                            sIdentityName = oSplitBillingRule.MainEngagement.Name.ToString()
                            sIdentityAlternateName = oSplitBillingRule.MainEngagement.AlternateName.ToString()
                        Else
                            sIdentityID = String.Empty
                            sIdentityName = String.Empty
                            sIdentityAlternateName = String.Empty
                        End If
                        oXmlElement = COMUtility.CreateElementsForIdentityField("mainengagement", sIdentityID, sIdentityName, sIdentityAlternateName)
                        oNode.Add(oXmlElement)
                        oXmlElement = Nothing

                        bMainEng = True
                    End If

                    oFFSplitNode = New XElement("engagementfixedfeesplitbilloverride")

                    'Add splitengagementId element
                    oXmlElement = New XElement("splitengagementid")
                    oXmlElement.Value = COMUtility.ValidatedId(oSplitBillingRule.SplitEngagementId, False, False)
                    oFFSplitNode.Add(oXmlElement)
                    oXmlElement = Nothing

                    'Add engagementfixedfee element
                    If COMUtility.DBNull2Nothing(oSplitBillingRule.EngagementFixedFee) IsNot Nothing Then
                        sIdentityID = oSplitBillingRule.EngagementFixedFee.Id.ToString()
                        sIdentityName = oSplitBillingRule.EngagementFixedFee.Name.ToString()
                        sIdentityAlternateName = oSplitBillingRule.EngagementFixedFee.AlternateName.ToString()
                    Else
                        sIdentityID = String.Empty
                        sIdentityName = String.Empty
                        sIdentityAlternateName = String.Empty
                    End If
                    oXmlElement = COMUtility.CreateElementsForIdentityField("engagementfixedfee", sIdentityID, sIdentityName, sIdentityAlternateName)
                    oFFSplitNode.Add(oXmlElement)
                    oXmlElement = Nothing

                    'Add createdby element
                    oXmlElement = New XElement("createdbyid")
                    ' The created-by id comes from the parent engagement, so all override rows
                    ' share it.
                    If COMUtility.DBNull2Nothing(oEngagement.CreatedBy) IsNot Nothing Then
                        oXmlElement.Value = COMUtility.ValidatedId(oEngagement.CreatedBy.ActionPerson.Id.ToString, False, False)
                    Else
                        oXmlElement.Value = ""
                    End If
                    oFFSplitNode.Add(oXmlElement)
                    oXmlElement = Nothing

                    'Add customer element
                    If COMUtility.DBNull2Nothing(oSplitBillingRule.Customer) IsNot Nothing Then
                        sIdentityID = oSplitBillingRule.Customer.Id.ToString()
                        sIdentityName = oSplitBillingRule.Customer.Name.ToString()
                        sIdentityAlternateName = oSplitBillingRule.Customer.AlternateName.ToString()
                    Else
                        sIdentityID = String.Empty
                        sIdentityName = String.Empty
                        sIdentityAlternateName = String.Empty
                    End If
                    oXmlElement = COMUtility.CreateElementsForIdentityField("customer", sIdentityID, sIdentityName, sIdentityAlternateName)
                    oFFSplitNode.Add(oXmlElement)
                    oXmlElement = Nothing

                    'Add maincontact element
                    If COMUtility.DBNull2Nothing(oSplitBillingRule.MainContact) IsNot Nothing Then
                        sIdentityID = oSplitBillingRule.MainContact.Id.ToString()
                        sIdentityName = oSplitBillingRule.MainContact.Name.ToString()
                        sIdentityAlternateName = oSplitBillingRule.MainContact.AlternateName.ToString()
                    Else
                        sIdentityID = String.Empty
                        sIdentityName = String.Empty
                        sIdentityAlternateName = String.Empty
                    End If
                    oXmlElement = COMUtility.CreateElementsForIdentityField("maincontact", sIdentityID, sIdentityName, sIdentityAlternateName)
                    oFFSplitNode.Add(oXmlElement)
                    oXmlElement = Nothing

                    'Add splitbyamount element
                    oXmlElement = New XElement("splitbyamount")
                    ' splitbyamount, percentage and amount are all written for every row. Nothing
                    ' in this routine chooses between percentage and amount based on the flag.
                    oXmlElement.Value = oSplitBillingRule.SplitByAmount
                    oFFSplitNode.Add(oXmlElement)
                    oXmlElement = Nothing

                    'Add percentage element
                    oXmlElement = New XElement("percentage")
                    oXmlElement.Value = oSplitBillingRule.Percentage.ToString
                    oFFSplitNode.Add(oXmlElement)
                    oXmlElement = Nothing

                    'Add amount element
                    oXmlElement = New XElement("amount")
                    oXmlElement.Value = oSplitBillingRule.Amount.ToString
                    oFFSplitNode.Add(oXmlElement)
                    oXmlElement = Nothing

                    'Add updatedby element
                    oXmlElement = New XElement("updatedbyid")
                    ' Updated-by also comes from the parent engagement; an empty updatedbyid
                    ' element is written when it is missing.
                    If COMUtility.DBNull2Nothing(oEngagement.UpdatedBy) IsNot Nothing Then
                        oXmlElement.Value = COMUtility.ValidatedId(oEngagement.UpdatedBy.ActionPerson.Id.ToString, False, False)
                    Else
                        oXmlElement.Value = ""
                    End If
                    oFFSplitNode.Add(oXmlElement)
                    oXmlElement = Nothing

                    'Add the action element.
                    oXmlElement = New XElement("action")
                    oXmlElement.Value = CInt(Action.IsProcessed)
                    oFFSplitNode.Add(oXmlElement)
                    oXmlElement = Nothing

                    ' Override rows are appended in list order after the mainengagement element,
                    ' and a row that fails partway is not added.
                    oNode.Add(oFFSplitNode)
                    iRowCount += 1
                Next
            End If

        Catch ex As Exception
            ' The label names the fixed fee override section in the shared -843 error.
            mCPEx.SetError(-843, "[Engagement FixedFee Split Billing Override]", True, "")
            rowError.CopyError(ex, True)

        Finally
            ' This runs on success and failure, merging this section's log and any captured
            ' exception into mCPEx.
            mCPEx.CopyError(rowError, False)
            rowError.WriteLogs(False)
            rowError = Nothing
        End Try

    End Sub

#End Region

End Class
