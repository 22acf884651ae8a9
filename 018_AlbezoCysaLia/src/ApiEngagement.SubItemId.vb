' Fills in the identifier of an engagement sub-record inside an XML node, choosing the record kind
' by a short type code passed to GetSubItemId. Each branch makes sure the node has the id element
' that kind uses. When that element is empty and the object is being added, the branch gathers key
' fields from the node and asks a helper class, using the shared mCPCon connection, for the
' matching id. The id is written back into the node and also returned. Exceptions are never thrown
' to the caller; they are copied into a cloned ApiException and merged into the shared mCPEx,
' whose logs are written in the Finally block on success and failure alike.
Imports System.Xml.Linq
Imports System.Enterpriseservices
Imports Albezo.Base.UIBase
Imports Albezo.Base.BusinessBase

Partial Public Class ApiEngagement : Inherits APIEntityBase : Implements Albezo.Base.BusinessBase.IEngagementBase

    ''' <summary>
    ''' Returns the id held in, or resolved for, the id element that belongs to sSubObjType. It
    ''' returns an empty string when the code has no branch, when the lookup conditions fail, or
    ''' when an exception happens before sRateId is set. The node is edited in place, so even when
    ''' no lookup runs, a recognised code leaves the caller's node with its id element present. Only
    ''' the SBR, RPR, SBF, SBP and SFI branches read sEngagementIdForSubObject.
    ''' </summary>
    Private Function GetSubItemId(ByRef oXmlNode As XElement, ByVal sSubObjType As String,
                                    Optional ByVal sEngagementIdForSubObject As String = "") As String

        ' Stays at the Date default (midnight, 1 January of year 1) when effectivedate is missing
        ' or not a date, and is passed to the history lookup in that state.
        Dim dtParam As Date

        ' Holds the result for whichever branch runs, not only billing rates. It starts empty, so
        ' an absent id element, an unmatched type code or an early exception all give an empty
        ' result.
        Dim sRateId As String = String.Empty
        ' Stays empty when the node has no action child. That blocks every lookup except BR,
        ' because all the other branches require action "2" or "update".
        Dim sAction As String = String.Empty
        Dim oElement As XElement

        Dim oStackLocal As New System.Diagnostics.StackFrame
        ' Works on a clone of the shared mCPEx, so this call's source and debug entries are built
        ' separately and merged back in the Finally block.
        Dim oEx As ApiException = mCPEx.Clone


        Try
            ' Records this method as the error source. The frame is not used again, so the
            ' reference is dropped right after.
            oEx.SetSource(oStackLocal)
            oStackLocal = Nothing

            oEx.SetLogs(CPLogLevelType.Debug, oXmlNode, "oXmlNode: ")
            oEx.SetLogs(CPLogLevelType.Debug, sSubObjType, "sSubObjType: ")

            ' The action text is lower-cased, so "Update" and "UPDATE" both match the "update"
            ' test in the branch conditions below.
            If oXmlNode.Element("action") IsNot Nothing Then
                sAction = oXmlNode.Element("action").Value.ToLower()
            End If
            ' The code is upper-cased before matching, so "br" selects the BR branch. A code with
            ' no Case leaves the node untouched and returns an empty string. A Nothing code makes
            ' ToUpper throw, and the Catch below records that.
            Select Case sSubObjType.ToUpper()
                'case BillingRate column
                Case "BR"
                    ' Adds an empty rateid element when none exists, so the result can later be
                    ' written back through Element("rateid").Value without a null check. An
                    ' existing element's value becomes the candidate result, and any non-empty
                    ' value, even whitespace, skips the lookup.
                    If oXmlNode.Element("rateid") Is Nothing Then
                        oElement = New XElement("rateid")
                        oXmlNode.Add(oElement)
                    Else
                        sRateId = oXmlNode.Element("rateid").Value
                    End If
                    'Augment if Rateid NOT present but need to be added
                    If sRateId = "" And _Action = CPObjectAction.Add Then
                        ' BR is the only branch that ignores the action element: any empty rateid
                        ' on an add triggers this block. The helper object is created before the
                        ' engagement test below, even if that test then fails.
                        Dim objBillingRate As New ApiEngBillingRate
                        Dim engagementId, billingOffice, BillingRole, resource As String
                        engagementId = String.Empty
                        BillingRole = String.Empty
                        billingOffice = String.Empty
                        resource = String.Empty

                        ' The engagement comes from the node's engagement/id child. BR only checks
                        ' that it is a valid id; it does not compare it with the class's
                        ' EngagementId as the FF, PRO, PR and SLA branches do.
                        If oXmlNode.Element("engagement") IsNot Nothing AndAlso oXmlNode.Element("engagement").Element("id") IsNot Nothing Then
                            engagementId = oXmlNode.Element("engagement").Element("id").Value
                        End If
                        ' VB's And evaluates both operands, so IsValidId is still called when
                        ' engagementId is empty.
                        If engagementId <> "" And COMUtility.IsValidId(engagementId) Then
                            ' Billing office, billing role and resource each default to an empty
                            ' string when their id child is absent, and are passed to the lookup
                            ' that way.
                            If oXmlNode.Element("billingoffice") IsNot Nothing AndAlso oXmlNode.Element("billingoffice").Element("id") IsNot Nothing Then
                                billingOffice = oXmlNode.Element("billingoffice").Element("id").Value
                            End If
                            If oXmlNode.Element("billingrole") IsNot Nothing AndAlso oXmlNode.Element("billingrole").Element("id") IsNot Nothing Then
                                BillingRole = oXmlNode.Element("billingrole").Element("id").Value
                            End If
                            If oXmlNode.Element("resource") IsNot Nothing AndAlso oXmlNode.Element("resource").Element("id") IsNot Nothing Then
                                resource = oXmlNode.Element("resource").Element("id").Value
                            End If

                            ' The helper is given this object's connection before its lookup is
                            ' called; every branch below repeats this pattern.
                            objBillingRate.CPConnection = mCPCon
                            sRateId = objBillingRate.getBillingRateId(engagementId, billingOffice, BillingRole, resource)

                            ' Writes into the rateid element found or created above, so the node
                            ' carries the lookup result even when that result is empty.
                            oXmlNode.Element("rateid").Value = sRateId
                        End If
                        objBillingRate = Nothing
                    End If

                    'case BillingRateHist column
                Case "BRH"
                    ' This branch fills billingrateseffectivedatesid. Unlike BR, it needs action
                    ' "2" or "update" in addition to an add before it looks anything up.
                    If oXmlNode.Element("billingrateseffectivedatesid") Is Nothing Then
                        oElement = New XElement("billingrateseffectivedatesid")
                        oXmlNode.Add(oElement)
                    Else
                        sRateId = oXmlNode.Element("billingrateseffectivedatesid").Value
                    End If
                    'Augment if BillingRateHist NOT present but BR column is present and need to be added
                    If sRateId = "" And (sAction = "2" Or sAction = "update") And _Action = CPObjectAction.Add Then
                        Dim sBillingRateId As String = String.Empty
                        Dim objBillingRateHist As New ApiEngBillingRateHistory

                        ' No engagement comparison guards this lookup. It is keyed only by the
                        ' billingrateid element, which is empty if missing, and by the effective
                        ' date.
                        If oXmlNode.Element("billingrateid") IsNot Nothing Then sBillingRateId = oXmlNode.Element("billingrateid").Value
                        ' IsDate guards CDate, so a value such as "n/a" leaves dtParam at its
                        ' default instead of throwing.
                        If oXmlNode.Element("effectivedate") IsNot Nothing AndAlso IsDate(oXmlNode.Element("effectivedate").Value) Then _
                            dtParam = CDate(oXmlNode.Element("effectivedate").Value)

                        objBillingRateHist.CPConnection = mCPCon
                        sRateId = objBillingRateHist.getBillingRateHistoryId(sBillingRateId, dtParam)


                        ' Stores the history id even if it is empty, so the element added above
                        ' always ends with the lookup's answer.
                        oXmlNode.Element("billingrateseffectivedatesid").Value = sRateId

                    End If

                    'case FixedFee column
                Case "FF"
                    ' Fixed fee ids live in fixedfeeid, the same element name that the FFI branch
                    ' fills.
                    If oXmlNode.Element("fixedfeeid") Is Nothing Then
                        oElement = New XElement("fixedfeeid")
                        oXmlNode.Add(oElement)
                    Else
                        sRateId = oXmlNode.Element("fixedfeeid").Value
                    End If
                    'Augment if FixedFee NOT present but need to be added
                    If sRateId = "" And (sAction = "2" Or sAction = "update") And _Action = CPObjectAction.Add Then
                        Dim sEngagementId As String = String.Empty
                        Dim userdefinedfee As String = String.Empty
                        Dim deliverable As String = String.Empty
                        ' Stays 0 when billingamount is missing or not numeric, and that 0 is
                        ' passed to getFixedFeeId.
                        Dim dblbillingamount As Decimal
                        Dim dtBillingDate As Date
                        Dim objFixedFee As New ApiEngFixedFee

                        If oXmlNode.Element("engagement") IsNot Nothing AndAlso oXmlNode.Element("engagement").Element("id") IsNot Nothing Then _
                            sEngagementId = oXmlNode.Element("engagement").Element("id").Value

                        ' The lookup runs only when the class's EngagementId is non-empty and
                        ' COMUtility.CompareGuid matches it to the node's engagement/id. Otherwise
                        ' fixedfeeid stays empty and an empty string is returned.
                        If EngagementId <> "" And COMUtility.CompareGuid(sEngagementId, EngagementId) Then
                            If oXmlNode.Element("userdefinedfixedfeeid") IsNot Nothing Then userdefinedfee = oXmlNode.Element("userdefinedfixedfeeid").Value
                            If oXmlNode.Element("deliverable") IsNot Nothing Then deliverable = oXmlNode.Element("deliverable").Value
                            ' IsNumeric guards CDec: "1500" becomes 1500D, while "abc" leaves the
                            ' amount at 0.
                            If oXmlNode.Element("billingamount") IsNot Nothing AndAlso IsNumeric(oXmlNode.Element("billingamount").Value) Then dblbillingamount = CDec(oXmlNode.Element("billingamount").Value)
                            If oXmlNode.Element("billingdate") IsNot Nothing AndAlso IsDate(oXmlNode.Element("billingdate").Value) Then dtBillingDate = CDate(oXmlNode.Element("billingdate").Value)

                            objFixedFee.CPConnection = mCPCon
                            sRateId = objFixedFee.getFixedFeeId(sEngagementId, userdefinedfee, deliverable, dblbillingamount, dtBillingDate)

                            oXmlNode.Element("fixedfeeid").Value = sRateId

                        End If
                        objFixedFee = Nothing
                    End If

                    'case FixedFeeItem column
                Case "FFI"
                    ' Fixed fee items are keyed by their parent fixed fee rather than the
                    ' engagement, so no EngagementId comparison guards this lookup. The result
                    ' goes into fixedfeeid, as in FF.
                    If oXmlNode.Element("fixedfeeid") Is Nothing Then
                        oElement = New XElement("fixedfeeid")
                        oXmlNode.Add(oElement)
                    Else
                        sRateId = oXmlNode.Element("fixedfeeid").Value
                    End If
                    'Augment if FixedFeeItem NOT present but need to be added
                    If sRateId = "" And (sAction = "2" Or sAction = "update") And _Action = CPObjectAction.Add Then
                        Dim parentfixedfeeId As String = String.Empty
                        Dim userdefinedfixedfeeid As String = String.Empty
                        Dim deliverable As String = String.Empty
                        Dim dblbillingamount As Decimal
                        Dim dtBillingDate As Date
                        Dim objFixedFeeItem As New ApiEngFixedFeeItem

                        ' A missing parentfixedfee/id sends an empty parent id to
                        ' getFixedFeeItemId; the lookup still runs.
                        If oXmlNode.Element("parentfixedfee") IsNot Nothing AndAlso oXmlNode.Element("parentfixedfee").Element("id") IsNot Nothing Then _
                            parentfixedfeeId = oXmlNode.Element("parentfixedfee").Element("id").Value
                        If oXmlNode.Element("userdefinedfixedfeeid") IsNot Nothing Then userdefinedfixedfeeid = oXmlNode.Element("userdefinedfixedfeeid").Value
                        If oXmlNode.Element("deliverable") IsNot Nothing Then deliverable = oXmlNode.Element("deliverable").Value
                        If oXmlNode.Element("billingamount") IsNot Nothing AndAlso IsNumeric(oXmlNode.Element("billingamount").Value) Then dblbillingamount = CDec(oXmlNode.Element("billingamount").Value)
                        If oXmlNode.Element("billingdate") IsNot Nothing AndAlso IsDate(oXmlNode.Element("billingdate").Value) Then dtBillingDate = CDate(oXmlNode.Element("billingdate").Value)

                        objFixedFeeItem.CPConnection = mCPCon
                        sRateId = objFixedFeeItem.getFixedFeeItemId(parentfixedfeeId, userdefinedfixedfeeid, deliverable, dblbillingamount, dtBillingDate)

                        oXmlNode.Element("fixedfeeid").Value = sRateId
                    End If

                    'case EngagementProduct column
                Case "PRO"
                    ' The product id goes into engagementproductid under the same empty-and-add
                    ' rule as the other branches.
                    If oXmlNode.Element("engagementproductid") Is Nothing Then
                        oElement = New XElement("engagementproductid")
                        oXmlNode.Add(oElement)
                    Else
                        sRateId = oXmlNode.Element("engagementproductid").Value
                    End If
                    'Augment if Rateid NOT present but need to be added
                    If sRateId = "" And (sAction = "2" Or sAction = "update") And _Action = CPObjectAction.Add Then
                        ' For example, take a node with action "Update", no engagementproductid,
                        ' and an engagement/id equal to EngagementId, while _Action is Add. The
                        ' element is added empty, sAction becomes "update", the lookup runs, and
                        ' its result is written back and returned.
                        Dim sEngagementId, productId As String
                        Dim equivalenteffectivedate As Date
                        Dim objEngProduct As New ApiEngProduct

                        sEngagementId = String.Empty
                        productId = String.Empty

                        If oXmlNode.Element("engagement") IsNot Nothing AndAlso oXmlNode.Element("engagement").Element("id") IsNot Nothing Then _
                            sEngagementId = oXmlNode.Element("engagement").Element("id").Value

                        If EngagementId <> "" And COMUtility.CompareGuid(sEngagementId, EngagementId) Then
                            If oXmlNode.Element("product") IsNot Nothing AndAlso oXmlNode.Element("product").Element("id") IsNot Nothing Then _
                                productId = oXmlNode.Element("product").Element("id").Value
                            ' productdate becomes the effective-date argument; an absent or
                            ' non-date value passes the Date default.
                            If oXmlNode.Element("productdate") IsNot Nothing AndAlso IsDate(oXmlNode.Element("productdate").Value) Then _
                                equivalenteffectivedate = CDate(oXmlNode.Element("productdate").Value)

                            objEngProduct.CPConnection = mCPCon
                            sRateId = objEngProduct.getProductId(sEngagementId, productId, equivalenteffectivedate)

                            oXmlNode.Element("engagementproductid").Value = sRateId

                        End If
                        objEngProduct = Nothing

                    End If

                    'case ProjectedResource column
                Case "PR"
                    ' Projected resources are stored in projectedresourceid.
                    If oXmlNode.Element("projectedresourceid") Is Nothing Then
                        oElement = New XElement("projectedresourceid")
                        oXmlNode.Add(oElement)
                    Else
                        sRateId = oXmlNode.Element("projectedresourceid").Value
                    End If
                    'Augment if Rateid NOT present but need to be added
                    If sRateId = "" And (sAction = "2" Or sAction = "update") And _Action = CPObjectAction.Add Then
                        Dim sEngagementId, BillingRole, resourceId, CpFunctionId As String
                        Dim ProjStartDate, ProjEndDate As Date
                        Dim objPR As New ApiEngProjectedResource

                        sEngagementId = String.Empty
                        BillingRole = String.Empty
                        resourceId = String.Empty
                        CpFunctionId = String.Empty

                        If oXmlNode.Element("engagement") IsNot Nothing AndAlso oXmlNode.Element("engagement").Element("id") IsNot Nothing Then _
                            sEngagementId = oXmlNode.Element("engagement").Element("id").Value

                        If EngagementId <> "" And COMUtility.CompareGuid(sEngagementId, EngagementId) Then
                            If oXmlNode.Element("billingrole") IsNot Nothing AndAlso oXmlNode.Element("billingrole").Element("id") IsNot Nothing Then _
                                BillingRole = oXmlNode.Element("billingrole").Element("id").Value
                            ' Start and finish dates default independently, so a node with only
                            ' startdate sends a real start date and a default finish date.
                            If oXmlNode.Element("startdate") IsNot Nothing AndAlso IsDate(oXmlNode.Element("startdate").Value) Then _
                                ProjStartDate = CDate(oXmlNode.Element("startdate").Value)
                            If oXmlNode.Element("finishdate") IsNot Nothing AndAlso IsDate(oXmlNode.Element("finishdate").Value) Then _
                                ProjEndDate = CDate(oXmlNode.Element("finishdate").Value)
                            If oXmlNode.Element("resource") IsNot Nothing AndAlso oXmlNode.Element("resource").Element("id") IsNot Nothing Then _
                                resourceId = oXmlNode.Element("resource").Element("id").Value
                            ' The cpfunction id is the last key. Like the others, it is empty when
                            ' its id child is missing.
                            If oXmlNode.Element("cpfunction") IsNot Nothing AndAlso oXmlNode.Element("cpfunction").Element("id") IsNot Nothing Then _
                                CpFunctionId = oXmlNode.Element("cpfunction").Element("id").Value

                            objPR.CPConnection = mCPCon
                            sRateId = objPR.getProjectedResourceId(sEngagementId, BillingRole, ProjStartDate, ProjEndDate, resourceId, CpFunctionId)

                            oXmlNode.Element("projectedresourceid").Value = sRateId

                        End If
                        objPR = Nothing

                    End If

                    'case "SLA" column
                Case "SLA"
                    ' SLA ids go into engagementslaid.
                    If oXmlNode.Element("engagementslaid") Is Nothing Then
                        oElement = New XElement("engagementslaid")
                        oXmlNode.Add(oElement)
                    Else
                        sRateId = oXmlNode.Element("engagementslaid").Value
                    End If
                    'Augment if Rateid NOT present but need to be added
                    If sRateId = "" And (sAction = "2" Or sAction = "update") And _Action = CPObjectAction.Add Then
                        Dim sEngagementId, productid, priorityid, requesttype As String

                        Dim objEngSLA As New ApiEngRequestSLA

                        sEngagementId = String.Empty
                        productid = String.Empty
                        priorityid = String.Empty
                        requesttype = String.Empty


                        If oXmlNode.Element("engagement") IsNot Nothing AndAlso oXmlNode.Element("engagement").Element("id") IsNot Nothing Then _
                            sEngagementId = oXmlNode.Element("engagement").Element("id").Value

                        If EngagementId <> "" And COMUtility.CompareGuid(sEngagementId, EngagementId) Then
                            If oXmlNode.Element("product") IsNot Nothing AndAlso oXmlNode.Element("product").Element("id") IsNot Nothing Then _
                                productid = oXmlNode.Element("product").Element("id").Value
                            If oXmlNode.Element("priority") IsNot Nothing AndAlso oXmlNode.Element("priority").Element("id") IsNot Nothing Then _
                                priorityid = oXmlNode.Element("priority").Element("id").Value
                            ' requesttype is read from the element's own text, not from an id
                            ' child as product and priority are.
                            If oXmlNode.Element("requesttype") IsNot Nothing Then requesttype = oXmlNode.Element("requesttype").Value

                            objEngSLA.CPConnection = mCPCon
                            sRateId = objEngSLA.getRequestSLAId(sEngagementId, productid, priorityid, requesttype)

                            oXmlNode.Element("engagementslaid").Value = sRateId

                        End If
                        objEngSLA = Nothing

                    End If
                    'case "SBR" column
                Case "SBR"
                    ' SBR, SBF, SBP and SFI all write to splitengagementid. Only the type code
                    ' decides which helper resolves it and which keys are read.
                    If oXmlNode.Element("splitengagementid") Is Nothing Then
                        oElement = New XElement("splitengagementid")
                        oXmlNode.Add(oElement)
                    Else
                        sRateId = oXmlNode.Element("splitengagementid").Value
                    End If
                    'Augment if Rateid NOT present but need to be added
                    If sRateId = "" And (sAction = "2" Or sAction = "update") And _Action = CPObjectAction.Add Then

                        Dim customer As String = String.Empty

                        Dim objSplitBillRule As New ApiEngSplitBillingRule

                        ' The split-bill and request-rule types take the engagement from
                        ' sEngagementIdForSubObject, not from an engagement element in the node.
                        ' That parameter defaults to an empty string, which matches no engagement,
                        ' so no lookup is made.
                        If EngagementId <> "" And COMUtility.CompareGuid(sEngagementIdForSubObject, EngagementId) Then
                            If oXmlNode.Element("customer") IsNot Nothing AndAlso oXmlNode.Element("customer").Element("id") IsNot Nothing Then _
                                customer = oXmlNode.Element("customer").Element("id").Value

                            objSplitBillRule.CPConnection = mCPCon

                            ' With no customer id the lookup is skipped, but the empty sRateId is
                            ' still written, so splitengagementid ends up present but empty.
                            If customer.Length > 0 _
                                    Then sRateId = objSplitBillRule.getSplitEngagementId(sEngagementIdForSubObject, customer)

                            oXmlNode.Element("splitengagementid").Value = sRateId

                        End If
                        objSplitBillRule = Nothing

                    End If
                    'case "RPR" column
                Case "RPR"
                    ' Request processing rule ids go into engagrequestbillingruleid's counterpart
                    ' here, engrequestbillingruleid.
                    If oXmlNode.Element("engrequestbillingruleid") Is Nothing Then
                        oElement = New XElement("engrequestbillingruleid")
                        oXmlNode.Add(oElement)
                    Else
                        sRateId = oXmlNode.Element("engrequestbillingruleid").Value
                    End If
                    'Augment if Rateid NOT present but need to be added
                    If sRateId = "" And (sAction = "2" Or sAction = "update") And _Action = CPObjectAction.Add Then

                        Dim requesttype As String = String.Empty

                        Dim objProcRule As New ApiEngRequestProcessingRule

                        If EngagementId <> "" And COMUtility.CompareGuid(sEngagementIdForSubObject, EngagementId) Then
                            If oXmlNode.Element("requesttype") IsNot Nothing Then requesttype = oXmlNode.Element("requesttype").Value

                            objProcRule.CPConnection = mCPCon

                            ' The lookup is keyed by sEngagementIdForSubObject and the request
                            ' type. The request type may be empty, since it is not tested before
                            ' the call.
                            If sEngagementIdForSubObject.Length > 0 _
                                    Then sRateId = objProcRule.getRequestProcessingRuleId(sEngagementIdForSubObject, requesttype)

                            oXmlNode.Element("engrequestbillingruleid").Value = sRateId

                        End If
                        objProcRule = Nothing

                    End If
                    'case "SBF" column
                Case "SBF"
                    ' SBF resolves the split from the node's engagementfixedfee/id and
                    ' customer/id. Both must be non-empty, or an empty value is written.
                    If oXmlNode.Element("splitengagementid") Is Nothing Then
                        oElement = New XElement("splitengagementid")
                        oXmlNode.Add(oElement)
                    Else
                        sRateId = oXmlNode.Element("splitengagementid").Value
                    End If
                    'Augment if Rateid NOT present but need to be added
                    If sRateId = "" And (sAction = "2" Or sAction = "update") And _Action = CPObjectAction.Add Then

                        Dim customer As String = String.Empty
                        Dim engagementFixedFee As String = String.Empty

                        Dim objSplitBillFF As New ApiEngFixedFeeSplitBillOverride

                        If EngagementId <> "" And COMUtility.CompareGuid(sEngagementIdForSubObject, EngagementId) Then
                            If oXmlNode.Element("customer") IsNot Nothing AndAlso oXmlNode.Element("customer").Element("id") IsNot Nothing Then _
                                customer = oXmlNode.Element("customer").Element("id").Value
                            If oXmlNode.Element("engagementfixedfee") IsNot Nothing AndAlso oXmlNode.Element("engagementfixedfee").Element("id") IsNot Nothing Then _
                                engagementFixedFee = oXmlNode.Element("engagementfixedfee").Element("id").Value
                            objSplitBillFF.CPConnection = mCPCon

                            ' VB's And evaluates both length tests. Both strings start as
                            ' String.Empty, so neither can be Nothing here.
                            If customer.Length > 0 And engagementFixedFee.Length > 0 _
                                    Then sRateId = objSplitBillFF.getSplitEngagementId(engagementFixedFee, customer)

                            oXmlNode.Element("splitengagementid").Value = sRateId

                        End If
                        objSplitBillFF = Nothing

                    End If
                    'case "SBP" column
                Case "SBP"
                    ' SBP reads the product from engagementproduct/id instead of a fixed fee, and
                    ' writes to the same splitengagementid element.
                    If oXmlNode.Element("splitengagementid") Is Nothing Then
                        oElement = New XElement("splitengagementid")
                        oXmlNode.Add(oElement)
                    Else
                        sRateId = oXmlNode.Element("splitengagementid").Value
                    End If
                    'Augment if Rateid NOT present but need to be added
                    If sRateId = "" And (sAction = "2" Or sAction = "update") And _Action = CPObjectAction.Add Then

                        Dim customer As String = String.Empty
                        Dim engagementProduct As String = String.Empty

                        Dim objSplitBillPro As New ApiEngProductSplitBillOverride

                        If EngagementId <> "" And COMUtility.CompareGuid(sEngagementIdForSubObject, EngagementId) Then
                            If oXmlNode.Element("customer") IsNot Nothing AndAlso oXmlNode.Element("customer").Element("id") IsNot Nothing Then _
                                customer = oXmlNode.Element("customer").Element("id").Value
                            If oXmlNode.Element("engagementproduct") IsNot Nothing AndAlso oXmlNode.Element("engagementproduct").Element("id") IsNot Nothing Then _
                                engagementProduct = oXmlNode.Element("engagementproduct").Element("id").Value
                            objSplitBillPro.CPConnection = mCPCon

                            ' Either id missing means no lookup, and splitengagementid is set to
                            ' the empty sRateId.
                            If customer.Length > 0 And engagementProduct.Length > 0 _
                                    Then sRateId = objSplitBillPro.getSplitEngagementId(engagementProduct, customer)

                            oXmlNode.Element("splitengagementid").Value = sRateId

                        End If
                        objSplitBillPro = Nothing

                    End If
                    'case "SFI" column
                Case "SFI"
                    ' SFI reads its item from engagementfixedfee/id, the same element SBF reads,
                    ' but hands it to the fixed-fee-item override helper.
                    If oXmlNode.Element("splitengagementid") Is Nothing Then
                        oElement = New XElement("splitengagementid")
                        oXmlNode.Add(oElement)
                    Else
                        sRateId = oXmlNode.Element("splitengagementid").Value
                    End If
                    'Augment if Rateid NOT present but need to be added
                    If sRateId = "" And (sAction = "2" Or sAction = "update") And _Action = CPObjectAction.Add Then

                        Dim customer As String = String.Empty
                        Dim engagementFixedFee As String = String.Empty

                        Dim objSplitBillFFI As New ApiEngFixedFeeItemSplitBillOverride

                        If EngagementId <> "" And COMUtility.CompareGuid(sEngagementIdForSubObject, EngagementId) Then
                            If oXmlNode.Element("customer") IsNot Nothing AndAlso oXmlNode.Element("customer").Element("id") IsNot Nothing Then _
                                customer = oXmlNode.Element("customer").Element("id").Value
                            If oXmlNode.Element("engagementfixedfee") IsNot Nothing AndAlso oXmlNode.Element("engagementfixedfee").Element("id") IsNot Nothing Then _
                                engagementFixedFee = oXmlNode.Element("engagementfixedfee").Element("id").Value
                            objSplitBillFFI.CPConnection = mCPCon

                            If customer.Length > 0 And engagementFixedFee.Length > 0 _
                                    Then sRateId = objSplitBillFFI.getSplitEngagementId(engagementFixedFee, customer)

                            oXmlNode.Element("splitengagementid").Value = sRateId

                        End If
                        objSplitBillFFI = Nothing

                    End If
            End Select

        Catch ex As Exception
            ' The exception is not rethrown. The method still returns whatever sRateId held when
            ' the failure happened, which may be an id already read from the node or an empty
            ' string.
            oEx.CopyError(ex)
        Finally
            ' Runs on both success and failure, merging this call's logs and any error into mCPEx
            ' and writing them. Callers learn of a failure only through mCPEx.
            mCPEx.CopyError(oEx)
            mCPEx.WriteLogs()
            oEx = Nothing
        End Try

        ' The returned value matches what was last written to, or read from, the branch's id
        ' element, unless an exception interrupted the branch.
        Return sRateId

    End Function


End Class
