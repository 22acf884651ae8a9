Imports System.Xml
Imports Albezo.BusinessServices
Imports Albezo.Base.Business
Imports Albezo.Base.BusinessBase

Partial Public Class ApiEngagement
    Inherits APIEntityBase

#Region "Methods"

    ''' <summary>
    ''' Loads this engagement and its child collections from one engagement XML element. With
    ''' bOriginal True the element is the stored record: every child of each section is built and
    ''' nothing is queued for deletion. With bOriginal False it is an incoming request: only
    ''' children whose action is 1/create or 2/update are built, and 3/delete children are kept
    ''' aside in the del...ElementList members. Returns 0 when the whole Try block ran and -9 when
    ''' any exception was raised. Exceptions are not rethrown; they are reported through mCPEx.
    ''' Because mXmlDoc is ByRef and the Finally block sets it to Nothing, the caller's variable is
    ''' Nothing after the call. The element itself may also have lost its bypassmetadatacheck and
    ''' udf children.
    ''' </summary>
    Private Function SetPropertiesByXML(ByRef mXmlDoc As XElement, Optional ByVal bOriginal As Boolean = False) As Integer
        ' Errors from this call are gathered on a clone of mCPEx, tagged with this method's stack
        ' frame, and merged back into mCPEx in Finally.
        Dim xEx As ApiException = mCPEx.Clone
        ' A parameterless StackFrame describes the method that constructs it, so SetSource
        ' receives this method's own frame rather than its caller's.
        Dim strStack As New StackFrame
        xEx.SetSource(strStack)
        ' Clearing the local only ends this variable's use. The frame object already handed to
        ' SetSource is not changed by this assignment.
        strStack = Nothing
        ' This stays -9 unless the Try block runs to its end.
        Dim CI As Integer = -9

        ' Header fields are read only for an incoming request with bUpdateEng set. With bOriginal
        ' True or bUpdateEng False, the engagement's own fields are left as they are and only the
        ' collections are loaded.
        If bOriginal = False Then
            ' bUpdateEng is object state, not a parameter. It must already be True before the call
            ' for an incoming request's header fields and bypassmetadatacheck to be read.
            ' Otherwise only the child sections below are processed.
            If bUpdateEng = True Then
                ' docn serves only as a node factory and is never loaded or saved. CreateReader
                ' returns a reader in its initial state, so ReadNode first advances it and then
                ' builds one XmlNode, owned by docn, holding the whole engagement element with all
                ' its children.
                Dim docn As XmlDocument = New XmlDocument()
                ' xmlNodeToEntity takes an XmlNode, so the XElement is read into one through its
                ' reader. The lookup ids below are assigned afterwards, so they override anything
                ' it set for the same properties.
                xmlNodeToEntity(docn.ReadNode(mXmlDoc.CreateReader), False)
                ' Each lookup field is taken from its id child only. A missing element or missing
                ' id leaves the current value unchanged.
                If Not mXmlDoc.Element("billingcurrency") Is Nothing Then
                    ' A present but empty id child still assigns its empty Value. For example,
                    ' <billingcurrency><id/></billingcurrency> overwrites BillingCurrency with an
                    ' empty string. The six lookups that follow behave the same way for their own
                    ' properties.
                    If Not mXmlDoc.Element("billingcurrency").Element("id") Is Nothing Then
                        BillingCurrency = mXmlDoc.Element("billingcurrency").Element("id").Value
                    End If
                End If
                If Not mXmlDoc.Element("engagementstatus") Is Nothing Then
                    If Not mXmlDoc.Element("engagementstatus").Element("id") Is Nothing Then
                        EngagementStatus = mXmlDoc.Element("engagementstatus").Element("id").Value
                    End If
                End If
                If Not mXmlDoc.Element("expensebillingtype") Is Nothing Then
                    If Not mXmlDoc.Element("expensebillingtype").Element("id") Is Nothing Then
                        ExpenseBillingType = mXmlDoc.Element("expensebillingtype").Element("id").Value
                    End If
                End If
                If Not mXmlDoc.Element("expensegla") Is Nothing Then
                    If Not mXmlDoc.Element("expensegla").Element("id") Is Nothing Then
                        ExpenseGLA = mXmlDoc.Element("expensegla").Element("id").Value
                    End If
                End If
                If Not mXmlDoc.Element("paymentterms") Is Nothing Then
                    If Not mXmlDoc.Element("paymentterms").Element("id") Is Nothing Then
                        PaymentTerms = mXmlDoc.Element("paymentterms").Element("id").Value
                    End If
                End If
                If Not mXmlDoc.Element("billingtype") Is Nothing Then
                    If Not mXmlDoc.Element("billingtype").Element("id") Is Nothing Then
                        BillingType = mXmlDoc.Element("billingtype").Element("id").Value
                    End If
                End If
                If Not mXmlDoc.Element("contracttype") Is Nothing Then
                    If Not mXmlDoc.Element("contracttype").Element("id") Is Nothing Then
                        ContractType = mXmlDoc.Element("contracttype").Element("id").Value
                    End If
                End If

                'Start code repaired/added TTS 23372, Item: 6 - 03/23/2016
                'Purpose: To handle the IsActive Flag coming from XML in bypassmetadatacheck node of payload
                'If payload do not have bypassmetadatacheck node then code in else block is for setting the default value
                'i.e aspects and engine will set the default value as per their logic
                If Not mXmlDoc.Element("bypassmetadatacheck") Is Nothing Then
                    ' The raw text goes to BypassMetadataCheckConvert together with whether it
                    ' passed IsNumeric. Any text, including an empty node, reaches the converter.
                    Dim strbypassmetadatacheck As String = String.Empty
                    ' blnisnumeric starts True and is cleared only when VB's IsNumeric rejects the
                    ' text. For example, "1" keeps it True, while "abc" or an empty node sets it
                    ' False. The converter receives both the raw text and this flag and alone
                    ' decides the stored value.
                    Dim blnisnumeric As Boolean = True
                    strbypassmetadatacheck = mXmlDoc.Element("bypassmetadatacheck").Value
                    If IsNumeric(strbypassmetadatacheck) = False Then
                        blnisnumeric = False
                    End If
                    Me.BypassMetadataCheck = Me.BypassMetadataCheckConvert(strbypassmetadatacheck, blnisnumeric)
                    ' xmlNodeToEntity has already seen this node. Removing it means the caller's
                    ' element no longer carries it after this call.
                    mXmlDoc.Element("bypassmetadatacheck").Remove()
                Else
                    ' This branch is reached only for an incoming request with bUpdateEng set.
                    ' With bOriginal True or bUpdateEng False, BypassMetadataCheck keeps whatever
                    ' value it already had and no node is touched.
                    Me.BypassMetadataCheck = Global.Albezo.Base.UIBase.CPMetadataCheck.BypassSet
                End If
                'End code repaired/added TTS 23372, Item: 6 - 03/23/2016
            End If
        End If

        ' This is the shared search key for all the Find predicates below. Each closure captures
        ' this variable rather than taking an id argument, so whatever vid holds at the moment
        ' Find runs is what gets matched. It must be assigned immediately before every Find, and
        ' it is always lowercased first.
        Dim vid As String = String.Empty
        ' List.Find calls the predicate on each item in order and returns the first match or
        ' Nothing. The test uses VB's string =, whose case sensitivity follows the project's
        ' Option Compare setting. Under the default binary compare, a loaded Id of "AB12" does not
        ' equal a vid of "ab12".
        Dim FindRateId As Predicate(Of ApiEngBillingRate) = Function(ByVal itm As ApiEngBillingRate) As Boolean
                                                               Return (itm.Id = vid)
                                                           End Function

        ' Used only by the history section, where vid comes from the element's
        ' billingrateseffectivedatesid child.
        Dim FindHistoryRateId As Predicate(Of ApiEngBillingRateHistory) = Function(ByVal itm As ApiEngBillingRateHistory) As Boolean
                                                                             Return (itm.Id = vid)
                                                                         End Function

        ' Used by the fixed fee section. There vid is taken from fixedfeeid after GetSubItemId has
        ' already run on the live element.
        Dim FindFFId As Predicate(Of ApiEngFixedFee) = Function(ByVal itm As ApiEngFixedFee) As Boolean
                                                          Return (itm.Id = vid)
                                                      End Function

        ' Used by the product section, with vid taken from engagementproductid after GetSubItemId.
        Dim FindPId As Predicate(Of ApiEngProduct) = Function(ByVal itm As ApiEngProduct) As Boolean
                                                        Return (itm.Id = vid)
                                                    End Function

        ' Used by the projected resource section, with vid taken from projectedresourceid.
        Dim FindPRId As Predicate(Of ApiEngProjectedResource) = Function(ByVal itm As ApiEngProjectedResource) As Boolean
                                                                   Return (itm.Id = vid)
                                                               End Function

        ' Used by the SLA section, with vid taken from engagementslaid.
        Dim FindSLAId As Predicate(Of ApiEngRequestSLA) = Function(ByVal itm As ApiEngRequestSLA) As Boolean
                                                             Return (itm.Id = vid)
                                                         End Function

        ' FoundFFITEM holds the result for one child of the fixed fee item section. It is cleared
        ' after every child so that a dropped update cannot re-add the object built for the child
        ' before it.
        Dim FoundFFITEM As ApiEngFixedFeeItem = Nothing
        ' Fixed fee items are matched on the element's fixedfeeid child, the same child name the
        ' fixed fee section uses. The search, however, runs over _engFixedFeeItems, not over the
        ' fixed fees.
        Dim FindFFIId As Predicate(Of ApiEngFixedFeeItem) = Function(ByVal itm As ApiEngFixedFeeItem) As Boolean
                                                               Return (itm.Id = vid)
                                                           End Function

        ' Used by the split billing rule section, with vid taken from splitengagementid after
        ' GetSubItemId has run with the section's engagement id.
        Dim FindSBRId As Predicate(Of ApiEngSplitBillingRule) = Function(ByVal itm As ApiEngSplitBillingRule) As Boolean
                                                                   Return (itm.Id = vid)
                                                               End Function

        ' Used by the request processing rule section, with vid taken from
        ' engrequestbillingruleid.
        Dim FindRPRId As Predicate(Of ApiEngRequestProcessingRule) = Function(ByVal itm As ApiEngRequestProcessingRule) As Boolean
                                                                        Return (itm.Id = vid)
                                                                    End Function

        ' The three override predicates take vid from splitengagementid. Each searches only its
        ' own override list, so equal ids in two different override lists never match across
        ' lists.
        Dim FindSBFFId As Predicate(Of ApiEngFixedFeeSplitBillOverride) = Function(ByVal itm As ApiEngFixedFeeSplitBillOverride) As Boolean
                                                                             Return (itm.Id = vid)
                                                                         End Function

        Dim FindSBPId As Predicate(Of ApiEngProductSplitBillOverride) = Function(ByVal itm As ApiEngProductSplitBillOverride) As Boolean
                                                                           Return (itm.Id = vid)
                                                                       End Function

        Dim FindSBFIId As Predicate(Of ApiEngFixedFeeItemSplitBillOverride) = Function(ByVal itm As ApiEngFixedFeeItemSplitBillOverride) As Boolean
                                                                                 Return (itm.Id = vid)
                                                                             End Function

        ' elements is reused by every section. Each section assigns its own query to it and sets
        ' it to Nothing after its loop, so one section never enumerates another section's
        ' children.
        Dim elements As IEnumerable(Of XElement)
        Dim rlist As List(Of ApiEngBillingRate)
        Dim r As ApiEngBillingRate

        Dim rhlist As List(Of ApiEngBillingRateHistory)
        Dim rh As ApiEngBillingRateHistory

        Dim fflist As List(Of ApiEngFixedFee)
        Dim ffslist As List(Of ApiEngFixedFeeItem)
        Dim ff As ApiEngFixedFee
        Dim sbflist As List(Of ApiEngFixedFeeSplitBillOverride)
        Dim sbf As ApiEngFixedFeeSplitBillOverride
        Dim sbflist1 As List(Of ApiEngFixedFeeItemSplitBillOverride)
        Dim sbfi As ApiEngFixedFeeItemSplitBillOverride

        Dim plist As List(Of ApiEngProduct)
        Dim p As ApiEngProduct
        Dim sbplist As List(Of ApiEngProductSplitBillOverride)
        Dim sbp As ApiEngProductSplitBillOverride

        Dim rolist As List(Of ApiEngProjectedResource)
        Dim ro As ApiEngProjectedResource

        Dim sList As List(Of ApiEngRequestSLA)
        Dim s As ApiEngRequestSLA

        Dim sblist As List(Of ApiEngSplitBillingRule)
        Dim sb As ApiEngSplitBillingRule

        Dim rallist As List(Of ApiEngRequestProcessingRule)
        Dim ral As ApiEngRequestProcessingRule
        ' relements1 and relements are used only for the existence and HasElements checks. The
        ' split billing, request rule and override sections use relements1, and the earlier
        ' sections use relements.
        Dim relements1 As XElement
        Dim relements As XElement
        Dim sid As String = String.Empty
        ' ActionValue holds the raw action text of the three single-object sections (revenue
        ' recognition, work location and work code). It is cleared before each of them so that a
        ' stale value never carries over.
        Dim ActionValue As String = String.Empty

        ' a counts filled slots, first in the allowed-view array and then, after its reset, in the
        ' allowed-edit array.
        Dim a As Integer = 0

        Try
            ' HasElements is False for a section holding only text, only attributes or nothing. So
            ' <engagementbillingrates/> clears _engBillingRates exactly as a missing section does.
            relements = mXmlDoc.Element("engagementbillingrates")
            If Not relements Is Nothing Then
                If relements.HasElements Then
                    rlist = New List(Of ApiEngBillingRate)
                    ' In original mode the children are taken whatever their action, so a delete
                    ' child is also built here, through the lookup branch.
                    If bOriginal = True Then
                        ' Elements with no name argument takes every child, whatever its tag. In
                        ' original mode the delete list is not assigned, so delBRElementList keeps
                        ' whatever it held before this call. It also keeps that value, in either
                        ' mode, when the section is absent or empty.
                        elements = mXmlDoc.Element("engagementbillingrates").Elements
                    Else
                        ' The filter trims actions and lowercases the word forms, so "2", " 2 "
                        ' and "Update" all qualify. It uses Or rather than OrElse, so all four
                        ' comparisons run for each child.
                        elements = mXmlDoc.Element("engagementbillingrates").Elements.Where(Function(newItem) ((newItem.Element("action").Value.Trim = "2") Or (newItem.Element("action").Value.Trim.ToLower = "update") Or (newItem.Element("action").Value.Trim = "1") Or (newItem.Element("action").Value.Trim.ToLower = "create")))
                        ' The delete list is a deferred LINQ query over mXmlDoc, not a snapshot.
                        ' It is evaluated whenever it is enumerated, against the tree as it stands
                        ' at that time. Every child of the section needs an action element, since
                        ' both filters read its Value. A child without one throws here or on
                        ' enumeration.
                        delBRElementList = mXmlDoc.Element("engagementbillingrates").Elements.Where(Function(newItem) ((newItem.Element("action").Value.Trim = "3") Or (newItem.Element("action").Value.Trim.ToLower = "delete")))
                    End If

                    ' In original mode a child with no nested elements is skipped by the
                    ' HasElements test and adds nothing to rlist.
                    For Each element In elements
                        If element.HasElements Then
                            ' This check reads the action without trimming, while the filter above
                            ' trims it. An action of " create " therefore passes the filter but is
                            ' handled by the lookup branch below rather than as a create.
                            If element.Element("action").Value = "1" Or (element.Element("action").Value.ToLower = "create") Then
                                ' A create always yields a fresh object without any lookup. A
                                ' create whose rateid equals a loaded rate's Id therefore gets its
                                ' own new object, and the loaded one is not reused.
                                r = New ApiEngBillingRate
                                r.CPConnection = mCPCon
                                ' element.ToString serializes the element and all its children to
                                ' XML text. The child object parses its own text copy, so later
                                ' changes to element in this tree do not reach it.
                                r.SetPropertiesByXML(element.ToString)
                            Else
                                ' This branch takes updates in incoming mode. In original mode it
                                ' takes every child that is not a create, including deletes and
                                ' unrecognised actions.
                                If Not _engBillingRates Is Nothing Then
                                    If _engBillingRates.Count > 0 Then
                                        If Not element.Element("rateid") Is Nothing Then
                                            ' The rateid is lowercased but not trimmed, so " r1"
                                            ' and "r1" are different search keys.
                                            vid = element.Element("rateid").Value.ToLower
                                            r = _engBillingRates.Find(FindRateId)
                                            ' A match is updated in place: SetPropertiesByXML with
                                            ' True lays the payload over the existing object, and
                                            ' that same object goes into the new list. An update
                                            ' whose rateid is not found becomes a new object. So
                                            ' does any update when no billing rates are loaded or
                                            ' the element has no rateid.
                                            If r Is Nothing Then
                                                r = New ApiEngBillingRate
                                                r.CPConnection = mCPCon
                                                r.SetPropertiesByXML(element.ToString)
                                            Else
                                                r.CPConnection = mCPCon
                                                r.SetPropertiesByXML(element.ToString, True)
                                            End If
                                        Else
                                            ' An element without a rateid is built as a new rate
                                            ' even when rates are already loaded.
                                            r = New ApiEngBillingRate
                                            r.CPConnection = mCPCon
                                            r.SetPropertiesByXML(element.ToString)
                                        End If
                                    Else
                                        r = New ApiEngBillingRate
                                        r.CPConnection = mCPCon
                                        r.SetPropertiesByXML(element.ToString)
                                    End If
                                Else
                                    r = New ApiEngBillingRate
                                    r.CPConnection = mCPCon
                                    r.SetPropertiesByXML(element.ToString)
                                End If
                            End If
                            ' In this section every branch assigns r, so each processed child adds
                            ' one entry. The later sections can leave their variable Nothing
                            ' through the empty-id rule, and the same guard keeps that out of
                            ' their lists.
                            If Not r Is Nothing Then
                                rlist.Add(r)
                            End If
                            r = Nothing
                        End If
                    Next

                    ' Each section replaces its collection outright with what this payload
                    ' produced. Existing items that the payload does not mention are not carried
                    ' over. A section that is absent, or present with no children, leaves the
                    ' collection Nothing. The same rule holds for every collection below.
                    _engBillingRates = rlist
                    rlist = Nothing
                    elements = Nothing
                Else
                    _engBillingRates = Nothing
                End If
            Else
                _engBillingRates = Nothing
            End If

            ' The history section builds no delete list. In incoming mode a history child marked
            ' as a delete is not enumerated and has no effect here.
            relements = mXmlDoc.Element("engagementbillingrateshistory")
            If Not relements Is Nothing Then
                If relements.HasElements Then
                    rhlist = New List(Of ApiEngBillingRateHistory)
                    If bOriginal = True Then
                        elements = mXmlDoc.Element("engagementbillingrateshistory").Elements
                    Else
                        elements = mXmlDoc.Element("engagementbillingrateshistory").Elements.Where(Function(newItem) ((newItem.Element("action").Value.Trim = "2") Or (newItem.Element("action").Value.Trim.ToLower = "update") Or (newItem.Element("action").Value.Trim = "1") Or (newItem.Element("action").Value.Trim.ToLower = "create")))
                    End If
                    Dim relement As XElement
                    Dim relements2 As IEnumerable(Of XElement) = Nothing
                    Dim rh1 As ApiEngBillingRateHistory = Nothing
                    ' Each history child first has a chance to resolve its billing rate, then
                    ' passes the gate, and then follows the billing-rate create and lookup
                    ' pattern, keyed on billingrateseffectivedatesid.
                    For Each element As XElement In elements
                        If element.HasElements Then
                            ' In original mode neither index resolution nor GetSubItemId runs, and
                            ' the gate below lets every child through.
                            If bOriginal = False Then
                                ' A history entry may name its billing rate by billingrateindex
                                ' instead of billingrateid. The index is resolved against the
                                ' engagementbillingrate elements in this same payload, and the
                                ' matched rate's rateid is copied into the history element. For
                                ' example, a history element with billingrateindex 2 and no
                                ' billingrateid, and exactly one rate with billingrateindex 2 and
                                ' rateid R, ends up with a billingrateid child whose value is R.
                                If element.Element("billingrateid") Is Nothing OrElse element.Element("billingrateid").Value.Trim.Length = 0 Then
                                    ' The index must be non-blank after trimming. A child with
                                    ' neither a billingrateid nor an index goes straight to the
                                    ' gate.
                                    If Not element.Element("billingrateindex") Is Nothing AndAlso element.Element("billingrateindex").Value.Trim.Length > 0 Then
                                        ' Without an engagementbillingrates section in this
                                        ' payload the index cannot be resolved, and billingrateid
                                        ' stays unset.
                                        If Not (mXmlDoc.Element("engagementbillingrates")) Is Nothing Then
                                            ' relements2 is a deferred query, so each Count and
                                            ' FirstOrDefault below reruns the filter. Every
                                            ' engagementbillingrate element must have a
                                            ' billingrateindex child, since its Value is read
                                            ' without a null check.
                                            relements2 = (mXmlDoc.Element("engagementbillingrates")).Elements("engagementbillingrate").Where(Function(itm) ((NumberEqual(itm.Element("billingrateindex").Value.Trim, element.Element("billingrateindex").Value.Trim))))
                                            If Not relements2 Is Nothing Then
                                                ' Exactly one rate with the same index is required.
                                                ' Zero matches or several leave billingrateid unset.
                                                If relements2.Count = 1 Then
                                                    ' relement is a live node of the payload tree, so
                                                    ' anything GetSubItemId writes into it lands in
                                                    ' mXmlDoc itself. The billing rate objects were
                                                    ' already built earlier from text copies and do not
                                                    ' see such changes.
                                                    relement = relements2.FirstOrDefault
                                                    ' GetSubItemId receives the matched rate element
                                                    ' before its rateid is read, so any value it places
                                                    ' there is the one copied. The rate element must end
                                                    ' up with a rateid child, because its Value is read
                                                    ' without a null check.
                                                    GetSubItemId(relement, "BR", "")
                                                    ' Each relements2.FirstOrDefault reruns the filter.
                                                    ' It names the same element as relement as long as
                                                    ' that element still has a matching
                                                    ' billingrateindex.
                                                    If Not relements2.FirstOrDefault.Element("rateid").Value.ToString = String.Empty Then
                                                        If element.Element("billingrateid") Is Nothing Then
                                                            ' The new billingrateid is appended as the last
                                                            ' child of the history element. The history object
                                                            ' is built from element.ToString later, so it parses
                                                            ' this value.
                                                            Dim rr As New XElement("billingrateid")
                                                            ' The rate's rateid text is copied exactly as it
                                                            ' stands, without trimming or lowercasing.
                                                            rr.Value = relements2.FirstOrDefault.Element("rateid").Value.ToString
                                                            element.Add(rr)
                                                        Else
                                                            ' A billingrateid child that exists but is blank is
                                                            ' overwritten in place rather than duplicated.
                                                            element.Element("billingrateid").Value = relements2.FirstOrDefault.Element("rateid").Value.ToString
                                                        End If
                                                    Else
                                                        ' An empty rateid clears relements2. The gate below
                                                        ' then falls back to the history element's own
                                                        ' billingrateid, which is still blank here, so the
                                                        ' element is skipped with warning -854.
                                                        relements2 = Nothing
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If

                                ' Only updates go through GetSubItemId here, and only outside
                                ' original mode.
                                If element.Element("action").Value = "2" Or (element.Element("action").Value.ToLower = "update") Then
                                    ' GetSubItemId runs after the index step, so it sees any
                                    ' billingrateid copied in above. It works on the live element,
                                    ' and the lookup below reads billingrateseffectivedatesid from
                                    ' the element afterwards.
                                    GetSubItemId(element, "BRH", "")
                                End If
                            End If

                            ' Outside original mode, a history entry is built only if its billing
                            ' rate was resolved, either by a single index match or by a non-blank
                            ' billingrateid of its own. Anything else is skipped and only raises
                            ' warning -854.
                            If bOriginal = True OrElse (Not relements2 Is Nothing AndAlso relements2.Count = 1) OrElse ((relements2 Is Nothing) AndAlso (Not element.Element("billingrateid") Is Nothing AndAlso element.Element("billingrateid").Value.Trim.Length <> 0)) Then

                                ' The create test reads the action without trimming. A create that
                                ' passed the gate never reaches the lookup, and a delete can reach
                                ' it only in original mode.
                                If element.Element("action").Value = "1" Or (element.Element("action").Value.ToLower = "create") Then
                                    rh = New ApiEngBillingRateHistory
                                    rh.CPConnection = mCPCon
                                    rh.SetPropertiesByXML(element.ToString)
                                Else
                                    If Not _engBillingRatesHistory Is Nothing Then
                                        If _engBillingRatesHistory.Count > 0 Then
                                            ' A history child without a
                                            ' billingrateseffectivedatesid child is built as a new
                                            ' entry, whatever its action.
                                            If Not element.Element("billingrateseffectivedatesid") Is Nothing Then
                                                vid = element.Element("billingrateseffectivedatesid").Value.ToLower
                                                rh = _engBillingRatesHistory.Find(FindHistoryRateId)
                                                If rh Is Nothing Then
                                                    ' An update with an empty id that matches no loaded
                                                    ' history entry is dropped: rh stays Nothing and
                                                    ' nothing is added to the list. A non-empty id that
                                                    ' is not found is created as a new entry. The fixed
                                                    ' fee, product, projected resource, SLA, split
                                                    ' billing and request rule sections below follow the
                                                    ' same rule.
                                                    If ((vid = "") And (element.Element("action").Value = "2" Or (element.Element("action").Value.ToLower = "update"))) Then
                                                        'do nothing 
                                                    Else
                                                        rh = New ApiEngBillingRateHistory
                                                        rh.CPConnection = mCPCon
                                                        rh.SetPropertiesByXML(element.ToString)
                                                    End If
                                                Else
                                                    rh.CPConnection = mCPCon
                                                    ' A matched history entry is updated in place with
                                                    ' the payload laid over it, and that same object
                                                    ' goes into the new list.
                                                    rh.SetPropertiesByXML(element.ToString, True)
                                                End If
                                            Else
                                                rh = New ApiEngBillingRateHistory
                                                rh.CPConnection = mCPCon
                                                rh.SetPropertiesByXML(element.ToString)
                                            End If
                                        Else
                                            rh = New ApiEngBillingRateHistory
                                            rh.CPConnection = mCPCon
                                            rh.SetPropertiesByXML(element.ToString)
                                        End If
                                    Else
                                        rh = New ApiEngBillingRateHistory
                                        rh.CPConnection = mCPCon
                                        rh.SetPropertiesByXML(element.ToString)
                                    End If
                                End If
                                If Not rh Is Nothing Then
                                    rhlist.Add(rh)
                                End If
                                ' Resetting rh matters for the empty-id branch above, which leaves
                                ' rh untouched. Without the reset, a dropped update would re-add
                                ' the object built for the previous child. The other sections
                                ' reset their variables for the same reason.
                                rh = Nothing
                            Else
                                ' The warning is raised once per skipped child, so three
                                ' unresolved history entries call SetWarnings three times.
                                xEx.SetWarnings(-854, "")
                            End If

                        End If
                    Next

                    If Not rh1 Is Nothing Then
                        rh1 = Nothing
                    End If

                    _engBillingRatesHistory = rhlist
                    rhlist = Nothing
                    elements = Nothing
                Else
                    _engBillingRatesHistory = Nothing
                End If
            Else
                _engBillingRatesHistory = Nothing
            End If

            ' Fixed fees follow the billing rate pattern, with three additions: a delete list,
            ' GetSubItemId before the lookup, and the empty-id rule for unmatched updates.
            relements = mXmlDoc.Element("engagementfixedfees")
            If Not relements Is Nothing Then
                If relements.HasElements Then
                    fflist = New List(Of ApiEngFixedFee)
                    If bOriginal = True Then
                        elements = mXmlDoc.Element("engagementfixedfees").Elements
                    Else
                        elements = mXmlDoc.Element("engagementfixedfees").Elements.Where(Function(newItem) ((newItem.Element("action").Value.Trim = "2") Or (newItem.Element("action").Value.Trim.ToLower = "update") Or (newItem.Element("action").Value.Trim = "1") Or (newItem.Element("action").Value.Trim.ToLower = "create")))
                        ' Deletes are kept only in delFFElementList and are never built into
                        ' _engFixedFees in incoming mode.
                        delFFElementList = mXmlDoc.Element("engagementfixedfees").Elements.Where(Function(newItem) ((newItem.Element("action").Value.Trim = "3") Or (newItem.Element("action").Value.Trim.ToLower = "delete")))
                    End If
                    Dim element As XElement
                    For Each element In elements
                        If element.HasElements Then
                            If element.Element("action").Value = "1" Or (element.Element("action").Value.ToLower = "create") Then
                                ff = New ApiEngFixedFee
                                ff.CPConnection = mCPCon
                                ff.SetPropertiesByXML(element.ToString)
                            Else
                                If Not _engFixedFees Is Nothing Then
                                    If _engFixedFees.Count > 0 Then
                                        ' GetSubItemId runs before fixedfeeid is read, so an id it
                                        ' places on the element is the one used for the lookup. It
                                        ' is only called when fixed fees are already loaded.
                                        ' Creates, and updates with no loaded list, skip it.
                                        GetSubItemId(element, "FF", "")
                                        If Not element.Element("fixedfeeid") Is Nothing Then
                                            vid = element.Element("fixedfeeid").Value.ToLower
                                            ff = _engFixedFees.Find(FindFFId)
                                            If ff Is Nothing Then
                                                ' For example, an update with <fixedfeeid/> that
                                                ' matches nothing is dropped, and an update with
                                                ' fixedfeeid "ff9" that matches nothing is built as
                                                ' new. An empty vid can still match a loaded fixed
                                                ' fee whose Id is empty, and that object is then
                                                ' updated in place.
                                                If ((vid = "") And (element.Element("action").Value = "2" Or (element.Element("action").Value.ToLower = "update"))) Then
                                                    'do nothing 
                                                Else
                                                    ff = New ApiEngFixedFee
                                                    ff.CPConnection = mCPCon
                                                    ff.SetPropertiesByXML(element.ToString)
                                                End If
                                            Else
                                                ff.CPConnection = mCPCon
                                                ff.SetPropertiesByXML(element.ToString, True)
                                            End If
                                        Else
                                            ff = New ApiEngFixedFee
                                            ff.CPConnection = mCPCon
                                            ff.SetPropertiesByXML(element.ToString)
                                        End If
                                    Else
                                        ff = New ApiEngFixedFee
                                        ff.CPConnection = mCPCon
                                        ff.SetPropertiesByXML(element.ToString)
                                    End If
                                Else
                                    ff = New ApiEngFixedFee
                                    ff.CPConnection = mCPCon
                                    ff.SetPropertiesByXML(element.ToString)
                                End If
                            End If

                            If Not ff Is Nothing Then
                                fflist.Add(ff)
                            End If
                            ff = Nothing
                        End If
                    Next

                    _engFixedFees = fflist
                    fflist = Nothing
                    elements = Nothing
                Else
                    _engFixedFees = Nothing
                End If
            Else
                _engFixedFees = Nothing
            End If

            ' Products mirror the fixed fee handling. Deletes go to delPElementList, GetSubItemId
            ' runs only when products are loaded, and lookups use engagementproductid.
            relements = mXmlDoc.Element("engagementproducts")
            If Not relements Is Nothing Then
                If relements.HasElements Then
                    plist = New List(Of ApiEngProduct)
                    If bOriginal = True Then
                        elements = mXmlDoc.Element("engagementproducts").Elements
                    Else
                        elements = mXmlDoc.Element("engagementproducts").Elements.Where(Function(newItem) ((newItem.Element("action").Value.Trim = "2") Or (newItem.Element("action").Value.Trim.ToLower = "update") Or (newItem.Element("action").Value.Trim = "1") Or (newItem.Element("action").Value.Trim.ToLower = "create")))
                        delPElementList = mXmlDoc.Element("engagementproducts").Elements.Where(Function(newItem) ((newItem.Element("action").Value.Trim = "3") Or (newItem.Element("action").Value.Trim.ToLower = "delete")))
                    End If
                    Dim element As XElement
                    For Each element In elements
                        If element.HasElements Then
                            If element.Element("action").Value = "1" Or (element.Element("action").Value.ToLower = "create") Then
                                p = New ApiEngProduct
                                p.CPConnection = mCPCon
                                p.SetPropertiesByXML(element.ToString)
                            Else
                                If Not _engProducts Is Nothing Then
                                    If _engProducts.Count > 0 Then
                                        ' The empty third argument is passed by every section
                                        ' without a section-level engagement id. The split
                                        ' billing, request rule and override sections pass their
                                        ' own id instead.
                                        GetSubItemId(element, "PRO", "")
                                        If Not element.Element("engagementproductid") Is Nothing Then
                                            vid = element.Element("engagementproductid").Value.ToLower
                                            p = _engProducts.Find(FindPId)
                                            If p Is Nothing Then
                                                If ((vid = "") And (element.Element("action").Value = "2" Or (element.Element("action").Value.ToLower = "update"))) Then
                                                    'do nothing 
                                                Else
                                                    p = New ApiEngProduct
                                                    p.CPConnection = mCPCon
                                                    p.SetPropertiesByXML(element.ToString)
                                                End If
                                            Else
                                                p.CPConnection = mCPCon
                                                p.SetPropertiesByXML(element.ToString, True)
                                            End If
                                        Else
                                            p = New ApiEngProduct
                                            p.CPConnection = mCPCon
                                            p.SetPropertiesByXML(element.ToString)
                                        End If
                                    Else
                                        p = New ApiEngProduct
                                        p.CPConnection = mCPCon
                                        p.SetPropertiesByXML(element.ToString)
                                    End If
                                Else
                                    p = New ApiEngProduct
                                    p.CPConnection = mCPCon
                                    p.SetPropertiesByXML(element.ToString)
                                End If
                            End If

                            If Not p Is Nothing Then
                                plist.Add(p)
                            End If
                            p = Nothing
                        End If
                    Next

                    _engProducts = plist
                    plist = Nothing
                    elements = Nothing
                Else
                    _engProducts = Nothing
                End If
            Else
                _engProducts = Nothing
            End If

            ' Projected resources follow the same pattern, keyed on projectedresourceid, with
            ' deletes going to delPRElementList.
            relements = mXmlDoc.Element("engagementprojectedresources")
            If Not relements Is Nothing Then
                If relements.HasElements Then
                    rolist = New List(Of ApiEngProjectedResource)
                    If bOriginal = True Then
                        elements = mXmlDoc.Element("engagementprojectedresources").Elements
                    Else
                        elements = mXmlDoc.Element("engagementprojectedresources").Elements.Where(Function(newItem) ((newItem.Element("action").Value.Trim = "2") Or (newItem.Element("action").Value.Trim.ToLower = "update") Or (newItem.Element("action").Value.Trim = "1") Or (newItem.Element("action").Value.Trim.ToLower = "create")))
                        delPRElementList = mXmlDoc.Element("engagementprojectedresources").Elements.Where(Function(newItem) ((newItem.Element("action").Value.Trim = "3") Or (newItem.Element("action").Value.Trim.ToLower = "delete")))
                    End If
                    Dim element As XElement
                    For Each element In elements
                        If element.HasElements Then
                            If element.Element("action").Value = "1" Or (element.Element("action").Value.ToLower = "create") Then
                                ro = New ApiEngProjectedResource
                                ro.CPConnection = mCPCon
                                ro.SetPropertiesByXML(element.ToString)
                            Else
                                If Not _engProjectedResources Is Nothing Then
                                    If _engProjectedResources.Count > 0 Then
                                        GetSubItemId(element, "PR", "")
                                        If Not element.Element("projectedresourceid") Is Nothing Then
                                            vid = element.Element("projectedresourceid").Value.ToLower
                                            ' The search goes through the EngProjectedResources
                                            ' property, while the two guards just above test the
                                            ' _engProjectedResources field.
                                            ro = EngProjectedResources.Find(FindPRId)
                                            If ro Is Nothing Then
                                                If ((vid = "") And (element.Element("action").Value = "2" Or (element.Element("action").Value.ToLower = "update"))) Then
                                                    'do nothing 
                                                Else
                                                    ro = New ApiEngProjectedResource
                                                    ro.CPConnection = mCPCon
                                                    ro.SetPropertiesByXML(element.ToString)
                                                End If
                                            Else
                                                ro.CPConnection = mCPCon
                                                ro.SetPropertiesByXML(element.ToString, True)
                                            End If
                                        Else
                                            ro = New ApiEngProjectedResource
                                            ro.CPConnection = mCPCon
                                            ro.SetPropertiesByXML(element.ToString)
                                        End If
                                    Else
                                        ro = New ApiEngProjectedResource
                                        ro.CPConnection = mCPCon
                                        ro.SetPropertiesByXML(element.ToString)
                                    End If
                                Else
                                    ro = New ApiEngProjectedResource
                                    ro.CPConnection = mCPCon
                                    ro.SetPropertiesByXML(element.ToString)
                                End If
                            End If
                            If Not ro Is Nothing Then
                                rolist.Add(ro)
                            End If
                            ro = Nothing
                        End If
                    Next

                    _engProjectedResources = rolist
                    rolist = Nothing
                    elements = Nothing
                Else
                    _engProjectedResources = Nothing
                End If
            Else
                _engProjectedResources = Nothing
            End If

            ' SLAs follow the same pattern, keyed on engagementslaid, with deletes going to
            ' delSLAElementList.
            relements = mXmlDoc.Element("engagementrequestslas")
            If Not relements Is Nothing Then
                If relements.HasElements Then
                    sList = New List(Of ApiEngRequestSLA)
                    If bOriginal = True Then
                        elements = mXmlDoc.Element("engagementrequestslas").Elements
                    Else
                        elements = mXmlDoc.Element("engagementrequestslas").Elements.Where(Function(newItem) ((newItem.Element("action").Value.Trim = "2") Or (newItem.Element("action").Value.Trim.ToLower = "update") Or (newItem.Element("action").Value.Trim = "1") Or (newItem.Element("action").Value.Trim.ToLower = "create")))
                        delSLAElementList = mXmlDoc.Element("engagementrequestslas").Elements.Where(Function(newItem) ((newItem.Element("action").Value.Trim = "3") Or (newItem.Element("action").Value.Trim.ToLower = "delete")))
                    End If
                    Dim element As XElement
                    For Each element In elements
                        If element.HasElements Then
                            If element.Element("action").Value = "1" Or (element.Element("action").Value.ToLower = "create") Then
                                s = New ApiEngRequestSLA
                                s.CPConnection = mCPCon
                                s.SetPropertiesByXML(element.ToString)
                            Else
                                If Not _engRequestSLAs Is Nothing Then
                                    If _engRequestSLAs.Count > 0 Then
                                        GetSubItemId(element, "SLA", "")
                                        If Not element.Element("engagementslaid") Is Nothing Then
                                            vid = element.Element("engagementslaid").Value.ToLower
                                            s = _engRequestSLAs.Find(FindSLAId)
                                            If s Is Nothing Then
                                                If ((vid = "") And (element.Element("action").Value = "2" Or (element.Element("action").Value.ToLower = "update"))) Then
                                                    'do nothing 
                                                Else
                                                    s = New ApiEngRequestSLA
                                                    s.CPConnection = mCPCon
                                                    s.SetPropertiesByXML(element.ToString)
                                                End If
                                            Else
                                                s.CPConnection = mCPCon
                                                s.SetPropertiesByXML(element.ToString, True)
                                            End If
                                        Else
                                            s = New ApiEngRequestSLA
                                            s.CPConnection = mCPCon
                                            s.SetPropertiesByXML(element.ToString)
                                        End If
                                    Else
                                        s = New ApiEngRequestSLA
                                        s.CPConnection = mCPCon
                                        s.SetPropertiesByXML(element.ToString)
                                    End If
                                Else
                                    s = New ApiEngRequestSLA
                                    s.CPConnection = mCPCon
                                    s.SetPropertiesByXML(element.ToString)
                                End If
                            End If
                            If Not s Is Nothing Then
                                sList.Add(s)
                            End If
                            s = Nothing
                        End If
                    Next

                    _engRequestSLAs = sList
                    sList = Nothing
                    elements = Nothing
                Else
                    _engRequestSLAs = Nothing
                End If
            Else
                _engRequestSLAs = Nothing
            End If

            ActionValue = String.Empty
            ' Revenue recognition has no bOriginal test, so it is handled in both modes. A stored
            ' record's engagementrevrec also needs an action child, and that child decides whether
            ' the object is kept.
            If Not mXmlDoc.Element("engagementrevrec") Is Nothing Then
                ' The raw value is stored here. Trimming and lowercasing happen only inside the
                ' comparison.
                ActionValue = mXmlDoc.Element("engagementrevrec").Element("action").Value
                ' Only action 9 or "unchange" clears revenue recognition. Any other value,
                ' including a delete, updates the loaded object in place or creates a new one. The
                ' section must have an action child.
                If ActionValue.ToLower.Trim <> "9" AndAlso ActionValue.ToLower.Trim <> "unchange" Then
                    ' For example, " Unchange " trims and lowercases to "unchange" and clears
                    ' _engRevRec. "3" or "delete" keeps the object and reloads it from the
                    ' element.
                    If Not _engRevRec Is Nothing Then
                        _engRevRec.CPConnection = mCPCon
                        ' An already loaded revenue recognition object is reused and the element
                        ' is laid over it. Otherwise a new object is built from the element alone.
                        _engRevRec.SetPropertiesByXML(mXmlDoc.Element("engagementrevrec").ToString, True)
                    Else
                        _engRevRec = New ApiEngRevRec
                        _engRevRec.CPConnection = mCPCon
                        _engRevRec.SetPropertiesByXML(mXmlDoc.Element("engagementrevrec").ToString)
                    End If
                Else
                    _engRevRec = Nothing
                End If
            Else
                _engRevRec = Nothing
            End If

            ActionValue = String.Empty
            ' Work location is also handled in both modes. Unlike revenue recognition, it is kept
            ' only on a create or update.
            If Not mXmlDoc.Element("engagementworklocation") Is Nothing Then
                ActionValue = mXmlDoc.Element("engagementworklocation").Element("action").Value
                ' Only create or update keeps a work location. Delete, unchange or any other value
                ' sets it to Nothing. The section must have an action child.
                If ActionValue.ToLower.Trim = "2" OrElse ActionValue.ToLower.Trim = "update" OrElse ActionValue.ToLower.Trim = "1" OrElse ActionValue.ToLower.Trim = "create" Then
                    ' For example, "Update" reloads the existing object, " 1 " builds a new one
                    ' when none is loaded, and "9" sets _engWorkLocation to Nothing.
                    If Not _engWorkLocation Is Nothing Then
                        _engWorkLocation.CPConnection = mCPCon
                        _engWorkLocation.SetPropertiesByXML(mXmlDoc.Element("engagementworklocation").ToString, True)
                    Else
                        _engWorkLocation = New ApiEngWorkLocation
                        _engWorkLocation.CPConnection = mCPCon
                        _engWorkLocation.SetPropertiesByXML(mXmlDoc.Element("engagementworklocation").ToString)
                    End If
                Else
                    _engWorkLocation = Nothing
                End If
            Else
                _engWorkLocation = Nothing
            End If

            ActionValue = String.Empty
            ' Work code is handled in both modes as well. A missing section clears it exactly as
            ' an unrecognised action does.
            If Not mXmlDoc.Element("engagementworkcode") Is Nothing Then
                ActionValue = mXmlDoc.Element("engagementworkcode").Element("action").Value
                ' Same rule as the work location: anything other than create or update clears the
                ' work code.
                If ActionValue.ToLower.Trim = "2" OrElse ActionValue.ToLower.Trim = "update" OrElse ActionValue.ToLower.Trim = "1" OrElse ActionValue.ToLower.Trim = "create" Then
                    If Not _engWorkCode Is Nothing Then
                        _engWorkCode.CPConnection = mCPCon
                        _engWorkCode.SetPropertiesByXML(mXmlDoc.Element("engagementworkcode").ToString, True)
                    Else
                        _engWorkCode = New ApiEngWorkCode
                        _engWorkCode.CPConnection = mCPCon
                        _engWorkCode.SetPropertiesByXML(mXmlDoc.Element("engagementworkcode").ToString)
                    End If
                Else
                    _engWorkCode = Nothing
                End If
            Else
                _engWorkCode = Nothing
            End If

            'Start: Engagement split billing rules

            relements1 = mXmlDoc.Element("engagementsplitbillingrules")
            ' Split billing rules take only engagementsplitbillingrule children. The section's
            ' mainengagement/id supplies the engagement id stamped on the rules built here.
            If Not relements1 Is Nothing Then
                If relements1.HasElements Then
                    sblist = New List(Of ApiEngSplitBillingRule)
                    If bOriginal = True Then
                        ' Only engagementsplitbillingrule children are taken, so the
                        ' mainengagement child sits beside the rules without being built as one.
                        elements = mXmlDoc.Element("engagementsplitbillingrules").Elements("engagementsplitbillingrule").Select(Function(newItem) newItem)
                        ' Count enumerates the query, so the id is read only when at least one
                        ' rule child exists. A section holding only mainengagement builds nothing
                        ' and leaves sEngagementIdForSBR unchanged.
                        If Not elements Is Nothing AndAlso elements.Count > 0 Then
                            ' The section-level mainengagement id is read only when the section
                            ' has at least one rule and the mainengagement/id child exists.
                            ' Otherwise sEngagementIdForSBR keeps whatever value it held before
                            ' this call.
                            If Not mXmlDoc.Element("engagementsplitbillingrules").Element("mainengagement") Is Nothing AndAlso Not mXmlDoc.Element("engagementsplitbillingrules").Element("mainengagement").Element("id") Is Nothing Then
                                sEngagementIdForSBR = mXmlDoc.Element("engagementsplitbillingrules").Element("mainengagement").Element("id").Value
                            End If
                        End If
                    Else
                        ' Only engagementsplitbillingrule children are filtered, so the
                        ' mainengagement sibling needs no action child. The earlier sections
                        ' filter every child of their section and so need an action on each one.
                        elements = mXmlDoc.Element("engagementsplitbillingrules").Elements("engagementsplitbillingrule").Where(Function(newItem) ((newItem.Element("action").Value.Trim = "2") Or (newItem.Element("action").Value.Trim.ToLower = "update") Or (newItem.Element("action").Value.Trim = "1") Or (newItem.Element("action").Value.Trim.ToLower = "create"))).Select(Function(newItem) newItem)
                        ' Deletes are kept in delSBRElementList, a deferred query over the rule
                        ' children only.
                        delSBRElementList = mXmlDoc.Element("engagementsplitbillingrules").Elements("engagementsplitbillingrule").Where(Function(newItem) ((newItem.Element("action").Value.Trim = "3") Or (newItem.Element("action").Value.Trim.ToLower = "delete"))).Select(Function(newItem) newItem)
                        ' Delete children alone are enough to read the main engagement id, so a
                        ' payload that only deletes rules still sets it.
                        If (Not elements Is Nothing AndAlso elements.Count > 0) OrElse (Not delSBRElementList Is Nothing AndAlso delSBRElementList.Count > 0) Then
                            ' With no creates, updates or deletes, or with no mainengagement/id,
                            ' sEngagementIdForSBR keeps the value it had before this call.
                            If Not mXmlDoc.Element("engagementsplitbillingrules").Element("mainengagement") Is Nothing AndAlso Not mXmlDoc.Element("engagementsplitbillingrules").Element("mainengagement").Element("id") Is Nothing Then
                                sEngagementIdForSBR = mXmlDoc.Element("engagementsplitbillingrules").Element("mainengagement").Element("id").Value
                            End If
                        End If
                    End If
                    ' In the create and fallback branches, each rule ends with MainEngagement.Id
                    ' equal to whatever sEngagementIdForSBR holds at that point.
                    For Each element In elements
                        If element.HasElements Then
                            If element.Element("action").Value = "1" Or (element.Element("action").Value.ToLower = "create") Then
                                sb = New ApiEngSplitBillingRule
                                sb.CPConnection = mCPCon
                                sb.SetPropertiesByXML(element.ToString)
                                ' For creates, and in the fallback branches below, the
                                ' section-level id is written after SetPropertiesByXML. In the two
                                ' lookup branches it is written before parsing. So parsing runs
                                ' last there, and the id in the element, if any, is what parsing
                                ' sees last.
                                sb.MainEngagement.Id = sEngagementIdForSBR
                            Else
                                If Not _engSplitBillingRules Is Nothing Then
                                    If _engSplitBillingRules.Count > 0 Then
                                        ' Unlike the earlier sections, GetSubItemId receives the
                                        ' section's engagement id here as well as the element.
                                        GetSubItemId(element, "SBR", sEngagementIdForSBR)
                                        If Not element.Element("splitengagementid") Is Nothing Then
                                            vid = element.Element("splitengagementid").Value.ToLower
                                            sb = _engSplitBillingRules.Find(FindSBRId)
                                            If sb Is Nothing Then
                                                If ((vid = "") And (element.Element("action").Value = "2" Or (element.Element("action").Value.ToLower = "update"))) Then
                                                    'do nothing 
                                                Else
                                                    sb = New ApiEngSplitBillingRule
                                                    sb.CPConnection = mCPCon
                                                    sb.MainEngagement.Id = sEngagementIdForSBR
                                                    sb.SetPropertiesByXML(element.ToString)
                                                End If
                                            Else
                                                sb.CPConnection = mCPCon
                                                sb.MainEngagement.Id = sEngagementIdForSBR
                                                sb.SetPropertiesByXML(element.ToString, True)
                                            End If
                                        Else
                                            sb = New ApiEngSplitBillingRule
                                            sb.CPConnection = mCPCon
                                            sb.SetPropertiesByXML(element.ToString)
                                            sb.MainEngagement.Id = sEngagementIdForSBR
                                        End If
                                    Else
                                        sb = New ApiEngSplitBillingRule
                                        sb.CPConnection = mCPCon
                                        sb.SetPropertiesByXML(element.ToString)
                                        sb.MainEngagement.Id = sEngagementIdForSBR
                                    End If
                                Else
                                    sb = New ApiEngSplitBillingRule
                                    sb.CPConnection = mCPCon
                                    sb.SetPropertiesByXML(element.ToString)
                                    sb.MainEngagement.Id = sEngagementIdForSBR
                                End If
                            End If
                            If Not sb Is Nothing Then
                                ' The total is only ever added to in this method and is not reset
                                ' here. Rules of 60 and 40 add 100, and a second call on the same
                                ' object adds them again. Original and incoming loads both add.
                                _NewSplitBillingPercentageTotal += sb.Percentage
                                sblist.Add(sb)
                            End If
                            sb = Nothing
                        End If
                    Next

                    ' Rules dropped by the empty-id rule are neither listed nor added to the
                    ' percentage total.
                    _engSplitBillingRules = sblist
                    sblist = Nothing
                    elements = Nothing
                Else
                    _engSplitBillingRules = Nothing
                End If
            Else
                _engSplitBillingRules = Nothing
            End If
            'End: Engagement split billing rules 

            relements = mXmlDoc.Element("engagementfixedfeeitems")
            ' Fixed fee items take only engagementfixedfeeitem children. In incoming mode they
            ' need a non-empty parentfixedfee id as well as a valid action.
            If Not relements Is Nothing Then
                If relements.HasElements Then
                    ffslist = New List(Of ApiEngFixedFeeItem)
                    If bOriginal = True Then
                        ' In original mode the parentfixedfee id is not checked, so items with an
                        ' empty parent id are built too, and no -851 warning is raised.
                        elements = mXmlDoc.Element("engagementfixedfeeitems").Elements("engagementfixedfeeitem").Select(Function(newItem) newItem)
                    Else
                        ' The length is taken without trimming, so a parent id of " " counts as
                        ' present. For example, three update items with parent ids "F1", "" and "
                        ' " give two built items, and the second only triggers -851.
                        elements = mXmlDoc.Element("engagementfixedfeeitems").Elements("engagementfixedfeeitem").Where(Function(newItem) ((((newItem.Element("action").Value.Trim = "2") Or (newItem.Element("action").Value.Trim.ToLower = "update") Or (newItem.Element("action").Value.Trim = "1") Or (newItem.Element("action").Value.Trim.ToLower = "create")) And (newItem.Element("parentfixedfee").Element("id").Value.Length > 0)))).Select(Function(newItem) newItem)
                        ' Fixed fee items whose parentfixedfee id is empty are neither built nor
                        ' queued for deletion, whatever their action. Their presence only raises
                        ' warning -851. Every item must have a parentfixedfee/id child, since its
                        ' Value is read without a null check in all three queries.
                        Dim tmp As IEnumerable(Of XElement) = mXmlDoc.Element("engagementfixedfeeitems").Elements("engagementfixedfeeitem").Where(Function(newItem) ((((newItem.Element("action").Value.Trim = "2") Or (newItem.Element("action").Value.Trim.ToLower = "update") Or (newItem.Element("action").Value.Trim = "1") Or (newItem.Element("action").Value.Trim.ToLower = "create") Or (newItem.Element("action").Value.Trim = "3") Or (newItem.Element("action").Value.Trim.ToLower = "delete")) And (newItem.Element("parentfixedfee").Element("id").Value.Length = 0)))).Select(Function(newItem) newItem)
                        ' tmp is enumerated once, by Count. One empty-parent item or many raise
                        ' the same single warning.
                        If tmp.Count > 0 Then
                            xEx.SetWarnings(-851, "")
                        End If
                        ' Deletes also need a non-empty parent id. Deletes with an empty parent id
                        ' count toward -851 instead.
                        delFixedFeeItemsElementList = mXmlDoc.Element("engagementfixedfeeitems").Elements("engagementfixedfeeitem").Where(Function(newItem) ((((newItem.Element("action").Value.Trim = "3") Or (newItem.Element("action").Value.Trim.ToLower = "delete")) And (newItem.Element("parentfixedfee").Element("id").Value.Length > 0)))).Select(Function(newItem) newItem)
                    End If
                    Dim element As XElement
                    For Each element In elements
                        If element.HasElements Then
                            If bOriginal = False Then
                                ' GetSubItemId works on the live element, so whatever it writes is
                                ' in place before the fixedfeeid lookup and the ToString calls
                                ' below.
                                If element.Element("action").Value = "2" Or (element.Element("action").Value.ToLower = "update") Then
                                    ' Unlike the other sections, GetSubItemId runs for every
                                    ' update item, before the loaded-list checks and whether or
                                    ' not any items are loaded.
                                    GetSubItemId(element, "FFI", "")
                                End If
                            End If

                            If element.Element("action").Value = "1" Or (element.Element("action").Value.ToLower = "create") Then
                                FoundFFITEM = New ApiEngFixedFeeItem
                                FoundFFITEM.CPConnection = mCPCon
                                FoundFFITEM.SetPropertiesByXML(element.ToString)
                            Else
                                ' Updates reach this point when items are loaded. In original
                                ' mode, any child that is not a create also comes this way.
                                If Not _engFixedFeeItems Is Nothing Then
                                    If _engFixedFeeItems.Count > 0 Then
                                        ' Fixed fee items are looked up by their fixedfeeid child,
                                        ' matched against each loaded item's Id.
                                        If Not element.Element("fixedfeeid") Is Nothing Then
                                            ' As in the other sections, vid is lowercased but not
                                            ' trimmed.
                                            vid = element.Element("fixedfeeid").Value.ToLower
                                            FoundFFITEM = _engFixedFeeItems.Find(FindFFIId)
                                            If FoundFFITEM Is Nothing Then
                                                If ((vid = "") And (element.Element("action").Value = "2" Or (element.Element("action").Value.ToLower = "update"))) Then
                                                    'do nothing 
                                                Else
                                                    FoundFFITEM = New ApiEngFixedFeeItem
                                                    FoundFFITEM.CPConnection = mCPCon
                                                    FoundFFITEM.SetPropertiesByXML(element.ToString)
                                                End If
                                            Else
                                                FoundFFITEM.CPConnection = mCPCon
                                                FoundFFITEM.SetPropertiesByXML(element.ToString, True)
                                            End If
                                        Else
                                            ' While items are loaded, a child without a fixedfeeid
                                            ' is built as a new item, even when its action is an
                                            ' update.
                                            FoundFFITEM = New ApiEngFixedFeeItem
                                            FoundFFITEM.CPConnection = mCPCon
                                            FoundFFITEM.SetPropertiesByXML(element.ToString)
                                        End If
                                    Else
                                        ' When no fixed fee items are loaded, an update is dropped
                                        ' rather than created; only other actions build a new
                                        ' item. This also applies with bOriginal True, where every
                                        ' child reaches this point whatever its action.
                                        If Not (element.Element("action").Value = "2" Or (element.Element("action").Value.ToLower = "update")) Then
                                            FoundFFITEM = New ApiEngFixedFeeItem
                                            FoundFFITEM.CPConnection = mCPCon
                                            FoundFFITEM.SetPropertiesByXML(element.ToString)
                                        End If
                                    End If
                                Else

                                    ' For example, with no fixed fee items loaded, an update is
                                    ' dropped. In original mode, a child whose action is "3" or
                                    ' "delete" is built as a new item.
                                    If Not (element.Element("action").Value = "2" Or (element.Element("action").Value.ToLower = "update")) Then
                                        FoundFFITEM = New ApiEngFixedFeeItem
                                        FoundFFITEM.CPConnection = mCPCon
                                        FoundFFITEM.SetPropertiesByXML(element.ToString)
                                    End If

                                End If
                            End If
                            If Not FoundFFITEM Is Nothing Then
                                ffslist.Add(FoundFFITEM)
                            End If
                            FoundFFITEM = Nothing
                        End If
                    Next

                    If Not FoundFFITEM Is Nothing Then
                        FoundFFITEM = Nothing
                    End If
                    ' Only items actually built are kept, so dropped updates leave nothing in
                    ' _engFixedFeeItems.
                    _engFixedFeeItems = ffslist
                    ffslist = Nothing
                    elements = Nothing
                Else
                    _engFixedFeeItems = Nothing
                End If
            Else
                _engFixedFeeItems = Nothing
            End If

            ' Request Processing Rules
            relements1 = mXmlDoc.Element("engagementrequestprocessingrules")
            ' Request processing rules mirror the split billing rules. They take the section id
            ' from engagement/id into sEngagementIdForRPR and add to no percentage total.
            If Not relements1 Is Nothing Then
                If relements1.HasElements Then
                    rallist = New List(Of ApiEngRequestProcessingRule)
                    If bOriginal = True Then
                        elements = mXmlDoc.Element("engagementrequestprocessingrules").Elements("engagementrequestprocessingrule").Select(Function(newItem) newItem)
                        ' As with split billing, the section id is read only when at least one
                        ' rule child exists.
                        If Not elements Is Nothing AndAlso elements.Count > 0 Then
                            ' The request rule section takes its id from engagement/id, not from
                            ' mainengagement as the split billing sections do.
                            If Not mXmlDoc.Element("engagementrequestprocessingrules").Element("engagement") Is Nothing AndAlso Not mXmlDoc.Element("engagementrequestprocessingrules").Element("engagement").Element("id") Is Nothing Then
                                sEngagementIdForRPR = mXmlDoc.Element("engagementrequestprocessingrules").Element("engagement").Element("id").Value
                            End If
                        End If
                    Else
                        elements = mXmlDoc.Element("engagementrequestprocessingrules").Elements("engagementrequestprocessingrule").Where(Function(newItem) ((newItem.Element("action").Value.Trim = "2") Or (newItem.Element("action").Value.Trim.ToLower = "update") Or (newItem.Element("action").Value.Trim = "1") Or (newItem.Element("action").Value.Trim.ToLower = "create"))).Select(Function(newItem) newItem)
                        ' Deletes are kept in delRPRElementList. Deletes alone are enough for the
                        ' section id to be read just below.
                        delRPRElementList = mXmlDoc.Element("engagementrequestprocessingrules").Elements("engagementrequestprocessingrule").Where(Function(newItem) ((newItem.Element("action").Value.Trim = "3") Or (newItem.Element("action").Value.Trim.ToLower = "delete"))).Select(Function(newItem) newItem)
                        If (Not elements Is Nothing AndAlso elements.Count > 0) OrElse (Not delRPRElementList Is Nothing AndAlso delRPRElementList.Count > 0) Then
                            If Not mXmlDoc.Element("engagementrequestprocessingrules").Element("engagement") Is Nothing AndAlso Not mXmlDoc.Element("engagementrequestprocessingrules").Element("engagement").Element("id") Is Nothing Then
                                sEngagementIdForRPR = mXmlDoc.Element("engagementrequestprocessingrules").Element("engagement").Element("id").Value
                            End If
                        End If
                    End If

                    For Each element In elements
                        If element.HasElements Then
                            If element.Element("action").Value = "1" Or (element.Element("action").Value.ToLower = "create") Then
                                ral = New ApiEngRequestProcessingRule
                                ral.CPConnection = mCPCon
                                ral.SetPropertiesByXML(element.ToString)
                                ' Every branch of this section writes Engagement.Id after parsing,
                                ' so each rule ends up carrying sEngagementIdForRPR.
                                ral.Engagement.Id = sEngagementIdForRPR
                            Else
                                If Not _engRequestProcessingRules Is Nothing Then
                                    If _engRequestProcessingRules.Count > 0 Then
                                        ' The section's engagement id reaches GetSubItemId before
                                        ' the engrequestbillingruleid lookup reads the element.
                                        GetSubItemId(element, "RPR", sEngagementIdForRPR)
                                        If Not element.Element("engrequestbillingruleid") Is Nothing Then
                                            vid = element.Element("engrequestbillingruleid").Value.ToLower
                                            ral = _engRequestProcessingRules.Find(FindRPRId)
                                            If ral Is Nothing Then
                                                If ((vid = "") And (element.Element("action").Value = "2" Or (element.Element("action").Value.ToLower = "update"))) Then
                                                    'do nothing 
                                                Else
                                                    ral = New ApiEngRequestProcessingRule
                                                    ral.CPConnection = mCPCon
                                                    ral.SetPropertiesByXML(element.ToString)
                                                    ral.Engagement.Id = sEngagementIdForRPR
                                                End If
                                            Else
                                                ral.CPConnection = mCPCon
                                                ral.SetPropertiesByXML(element.ToString, True)
                                                ral.Engagement.Id = sEngagementIdForRPR
                                            End If
                                        Else
                                            ral = New ApiEngRequestProcessingRule
                                            ral.CPConnection = mCPCon
                                            ral.SetPropertiesByXML(element.ToString)
                                            ral.Engagement.Id = sEngagementIdForRPR
                                        End If
                                    Else
                                        ral = New ApiEngRequestProcessingRule
                                        ral.CPConnection = mCPCon
                                        ral.SetPropertiesByXML(element.ToString)
                                        ral.Engagement.Id = sEngagementIdForRPR
                                    End If
                                Else
                                    ral = New ApiEngRequestProcessingRule
                                    ral.CPConnection = mCPCon
                                    ral.SetPropertiesByXML(element.ToString)
                                    ral.Engagement.Id = sEngagementIdForRPR
                                End If
                            End If
                            If Not ral Is Nothing Then
                                rallist.Add(ral)
                            End If
                            ral = Nothing
                        End If
                    Next

                    _engRequestProcessingRules = rallist
                    rallist = Nothing
                    elements = Nothing
                Else
                    _engRequestProcessingRules = Nothing
                End If
            Else
                _engRequestProcessingRules = Nothing
            End If

            'Start: Engagement fixed fee split bill rules overrides

            relements1 = mXmlDoc.Element("engagementfixedfeesplitbilloverrides")
            ' Fixed fee split overrides follow the split billing rule layout, with their own id in
            ' sEngagementIdForSBF and deletes in delFFSplitBillElementList.
            If Not relements1 Is Nothing Then
                If relements1.HasElements Then
                    sbflist = New List(Of ApiEngFixedFeeSplitBillOverride)
                    If bOriginal = True Then
                        elements = mXmlDoc.Element("engagementfixedfeesplitbilloverrides").Elements("engagementfixedfeesplitbilloverride").Select(Function(newItem) newItem)
                        If Not elements Is Nothing AndAlso elements.Count > 0 Then
                            If Not mXmlDoc.Element("engagementfixedfeesplitbilloverrides").Element("mainengagement") Is Nothing AndAlso Not mXmlDoc.Element("engagementfixedfeesplitbilloverrides").Element("mainengagement").Element("id") Is Nothing Then
                                sEngagementIdForSBF = mXmlDoc.Element("engagementfixedfeesplitbilloverrides").Element("mainengagement").Element("id").Value
                            End If
                        End If
                    Else
                        elements = mXmlDoc.Element("engagementfixedfeesplitbilloverrides").Elements("engagementfixedfeesplitbilloverride").Where(Function(newItem) ((newItem.Element("action").Value.Trim = "2") Or (newItem.Element("action").Value.Trim.ToLower = "update") Or (newItem.Element("action").Value.Trim = "1") Or (newItem.Element("action").Value.Trim.ToLower = "create"))).Select(Function(newItem) newItem)
                        delFFSplitBillElementList = mXmlDoc.Element("engagementfixedfeesplitbilloverrides").Elements("engagementfixedfeesplitbilloverride").Where(Function(newItem) ((newItem.Element("action").Value.Trim = "3") Or (newItem.Element("action").Value.Trim.ToLower = "delete"))).Select(Function(newItem) newItem)
                        ' Here too, delete children alone are enough for mainengagement/id to be
                        ' read.
                        If (Not elements Is Nothing AndAlso elements.Count > 0) OrElse (Not delFFSplitBillElementList Is Nothing AndAlso delFFSplitBillElementList.Count > 0) Then
                            If Not mXmlDoc.Element("engagementfixedfeesplitbilloverrides").Element("mainengagement") Is Nothing AndAlso Not mXmlDoc.Element("engagementfixedfeesplitbilloverrides").Element("mainengagement").Element("id") Is Nothing Then
                                sEngagementIdForSBF = mXmlDoc.Element("engagementfixedfeesplitbilloverrides").Element("mainengagement").Element("id").Value
                            End If
                        End If
                    End If

                    For Each element In elements
                        If element.HasElements Then
                            If element.Element("action").Value = "1" Or (element.Element("action").Value.ToLower = "create") Then
                                sbf = New ApiEngFixedFeeSplitBillOverride
                                sbf.CPConnection = mCPCon
                                sbf.SetPropertiesByXML(element.ToString)
                                sbf.MainEngagement.Id = sEngagementIdForSBF
                            Else
                                If Not _EngFFSplitBillOverrides Is Nothing Then
                                    If _EngFFSplitBillOverrides.Count > 0 Then
                                        ' GetSubItemId receives sEngagementIdForSBF before the
                                        ' splitengagementid lookup.
                                        GetSubItemId(element, "SBF", sEngagementIdForSBF)
                                        ' Split override lookups use splitengagementid, matched
                                        ' against each loaded override's Id.
                                        If Not element.Element("splitengagementid") Is Nothing Then
                                            vid = element.Element("splitengagementid").Value.ToLower
                                            sbf = _EngFFSplitBillOverrides.Find(FindSBFFId)
                                            If sbf Is Nothing Then
                                                If ((vid = "") And (element.Element("action").Value = "2" Or (element.Element("action").Value.ToLower = "update"))) Then
                                                    'do nothing 
                                                Else
                                                    sbf = New ApiEngFixedFeeSplitBillOverride
                                                    sbf.CPConnection = mCPCon
                                                    ' As with the split billing rules, the two lookup
                                                    ' branches set MainEngagement.Id before parsing, and
                                                    ' the create and fallback branches set it after.
                                                    sbf.MainEngagement.Id = sEngagementIdForSBF
                                                    sbf.SetPropertiesByXML(element.ToString)
                                                End If
                                            Else
                                                sbf.CPConnection = mCPCon
                                                sbf.MainEngagement.Id = sEngagementIdForSBF
                                                sbf.SetPropertiesByXML(element.ToString, True)
                                            End If
                                        Else
                                            sbf = New ApiEngFixedFeeSplitBillOverride
                                            sbf.CPConnection = mCPCon
                                            sbf.SetPropertiesByXML(element.ToString)
                                            sbf.MainEngagement.Id = sEngagementIdForSBF
                                        End If
                                    Else
                                        sbf = New ApiEngFixedFeeSplitBillOverride
                                        sbf.CPConnection = mCPCon
                                        sbf.SetPropertiesByXML(element.ToString)
                                        sbf.MainEngagement.Id = sEngagementIdForSBF
                                    End If
                                Else
                                    sbf = New ApiEngFixedFeeSplitBillOverride
                                    sbf.CPConnection = mCPCon
                                    sbf.SetPropertiesByXML(element.ToString)
                                    sbf.MainEngagement.Id = sEngagementIdForSBF
                                End If
                            End If
                            If Not sbf Is Nothing Then
                                ' This total is separate from _NewSplitBillingPercentageTotal,
                                ' which only the rules feed. It too is only ever added to in this
                                ' method, so repeated calls accumulate.
                                _NewFFSplitBillingPercentageTotal += sbf.Percentage
                                sbflist.Add(sbf)
                            End If
                            sbf = Nothing
                        End If
                    Next

                    _EngFFSplitBillOverrides = sbflist
                    sbflist = Nothing
                    elements = Nothing
                Else
                    _EngFFSplitBillOverrides = Nothing
                End If
            Else
                _EngFFSplitBillOverrides = Nothing
            End If
            'End: Engagement fixed fee split bill rules overrides

            'Start: Engagement products split bill rules
            relements1 = mXmlDoc.Element("engagementproductsplitbilloverrides")
            ' Product overrides follow the same layout, with sEngagementIdForSBP and
            ' delProSplitBillElementList.
            If Not relements1 Is Nothing Then
                If relements1.HasElements Then
                    sbplist = New List(Of ApiEngProductSplitBillOverride)
                    If bOriginal = True Then
                        elements = mXmlDoc.Element("engagementproductsplitbilloverrides").Elements("engagementproductsplitbilloverride").Select(Function(newItem) newItem)
                        If Not elements Is Nothing AndAlso elements.Count > 0 Then
                            If Not mXmlDoc.Element("engagementproductsplitbilloverrides").Element("mainengagement") Is Nothing AndAlso Not mXmlDoc.Element("engagementproductsplitbilloverrides").Element("mainengagement").Element("id") Is Nothing Then
                                sEngagementIdForSBP = mXmlDoc.Element("engagementproductsplitbilloverrides").Element("mainengagement").Element("id").Value
                            End If
                        End If
                    Else
                        elements = mXmlDoc.Element("engagementproductsplitbilloverrides").Elements("engagementproductsplitbilloverride").Where(Function(newItem) ((newItem.Element("action").Value.Trim = "2") Or (newItem.Element("action").Value.Trim.ToLower = "update") Or (newItem.Element("action").Value.Trim = "1") Or (newItem.Element("action").Value.Trim.ToLower = "create"))).Select(Function(newItem) newItem)
                        delProSplitBillElementList = mXmlDoc.Element("engagementproductsplitbilloverrides").Elements("engagementproductsplitbilloverride").Where(Function(newItem) ((newItem.Element("action").Value.Trim = "3") Or (newItem.Element("action").Value.Trim.ToLower = "delete"))).Select(Function(newItem) newItem)
                        If (Not elements Is Nothing AndAlso elements.Count > 0) OrElse (Not delProSplitBillElementList Is Nothing AndAlso delProSplitBillElementList.Count > 0) Then
                            If Not mXmlDoc.Element("engagementproductsplitbilloverrides").Element("mainengagement") Is Nothing AndAlso Not mXmlDoc.Element("engagementproductsplitbilloverrides").Element("mainengagement").Element("id") Is Nothing Then
                                sEngagementIdForSBP = mXmlDoc.Element("engagementproductsplitbilloverrides").Element("mainengagement").Element("id").Value
                            End If
                        End If
                    End If
                    For Each element As XElement In elements
                        If element.HasElements Then
                            If element.Element("action").Value = "1" Or (element.Element("action").Value.ToLower = "create") Then
                                sbp = New ApiEngProductSplitBillOverride
                                sbp.CPConnection = mCPCon
                                sbp.SetPropertiesByXML(element.ToString)
                                sbp.MainEngagement.Id = sEngagementIdForSBP
                            Else
                                If Not _EngProductSplitBillOverrides Is Nothing Then
                                    If _EngProductSplitBillOverrides.Count > 0 Then
                                        ' GetSubItemId receives sEngagementIdForSBP before the
                                        ' splitengagementid lookup.
                                        GetSubItemId(element, "SBP", sEngagementIdForSBP)
                                        If Not element.Element("splitengagementid") Is Nothing Then
                                            vid = element.Element("splitengagementid").Value.ToLower
                                            sbp = _EngProductSplitBillOverrides.Find(FindSBPId)
                                            If sbp Is Nothing Then
                                                If ((vid = "") And (element.Element("action").Value = "2" Or (element.Element("action").Value.ToLower = "update"))) Then
                                                    'do nothing 
                                                Else
                                                    sbp = New ApiEngProductSplitBillOverride
                                                    sbp.CPConnection = mCPCon
                                                    sbp.MainEngagement.Id = sEngagementIdForSBP
                                                    sbp.SetPropertiesByXML(element.ToString)
                                                End If
                                            Else
                                                sbp.CPConnection = mCPCon
                                                sbp.MainEngagement.Id = sEngagementIdForSBP
                                                sbp.SetPropertiesByXML(element.ToString, True)
                                            End If
                                        Else
                                            sbp = New ApiEngProductSplitBillOverride
                                            sbp.CPConnection = mCPCon
                                            sbp.SetPropertiesByXML(element.ToString)
                                            sbp.MainEngagement.Id = sEngagementIdForSBP
                                        End If
                                    Else
                                        sbp = New ApiEngProductSplitBillOverride
                                        sbp.CPConnection = mCPCon
                                        sbp.SetPropertiesByXML(element.ToString)
                                        sbp.MainEngagement.Id = sEngagementIdForSBP
                                    End If
                                Else
                                    sbp = New ApiEngProductSplitBillOverride
                                    sbp.CPConnection = mCPCon
                                    sbp.SetPropertiesByXML(element.ToString)
                                    sbp.MainEngagement.Id = sEngagementIdForSBP
                                End If
                            End If
                            If Not sbp Is Nothing Then
                                ' Product overrides add into the same total as fixed fee
                                ' overrides, and fixed fee item overrides do too. Overrides of 50,
                                ' 30 and 20 across the three kinds give 100 in
                                ' _NewFFSplitBillingPercentageTotal.
                                _NewFFSplitBillingPercentageTotal += sbp.Percentage
                                sbplist.Add(sbp)
                            End If
                            sbp = Nothing
                        End If
                    Next
                    _EngProductSplitBillOverrides = sbplist
                    sbplist = Nothing
                    elements = Nothing
                Else
                    _EngProductSplitBillOverrides = Nothing
                End If
            Else
                _EngProductSplitBillOverrides = Nothing
            End If
            'End: Engagement products split bill rules

            'Start: Engagement fixed feeitem's split bill logic
            relements1 = mXmlDoc.Element("engagementfixedfeeitemsplitbilloverrides")
            ' Fixed fee item overrides follow the same layout, with sEngagementIdForSFI and
            ' delFFISplitBillElementList.
            If Not relements1 Is Nothing Then
                If relements1.HasElements Then
                    sbflist1 = New List(Of ApiEngFixedFeeItemSplitBillOverride)
                    If bOriginal = True Then
                        elements = mXmlDoc.Element("engagementfixedfeeitemsplitbilloverrides").Elements("engagementfixedfeeitemsplitbilloverride").Select(Function(newItem) newItem)
                        If Not elements Is Nothing AndAlso elements.Count > 0 Then
                            If Not mXmlDoc.Element("engagementfixedfeeitemsplitbilloverrides").Element("mainengagement") Is Nothing AndAlso Not mXmlDoc.Element("engagementfixedfeeitemsplitbilloverrides").Element("mainengagement").Element("id") Is Nothing Then
                                sEngagementIdForSFI = mXmlDoc.Element("engagementfixedfeeitemsplitbilloverrides").Element("mainengagement").Element("id").Value
                            End If
                        End If
                    Else
                        elements = mXmlDoc.Element("engagementfixedfeeitemsplitbilloverrides").Elements("engagementfixedfeeitemsplitbilloverride").Where(Function(newItem) ((newItem.Element("action").Value.Trim = "2") Or (newItem.Element("action").Value.Trim.ToLower = "update") Or (newItem.Element("action").Value.Trim = "1") Or (newItem.Element("action").Value.Trim.ToLower = "create"))).Select(Function(newItem) newItem)
                        delFFISplitBillElementList = mXmlDoc.Element("engagementfixedfeeitemsplitbilloverrides").Elements("engagementfixedfeeitemsplitbilloverride").Where(Function(newItem) ((newItem.Element("action").Value.Trim = "3") Or (newItem.Element("action").Value.Trim.ToLower = "delete"))).Select(Function(newItem) newItem)
                        If (Not elements Is Nothing AndAlso elements.Count > 0) OrElse (Not delFFISplitBillElementList Is Nothing AndAlso delFFISplitBillElementList.Count > 0) Then
                            If Not mXmlDoc.Element("engagementfixedfeeitemsplitbilloverrides").Element("mainengagement") Is Nothing AndAlso Not mXmlDoc.Element("engagementfixedfeeitemsplitbilloverrides").Element("mainengagement").Element("id") Is Nothing Then
                                sEngagementIdForSFI = mXmlDoc.Element("engagementfixedfeeitemsplitbilloverrides").Element("mainengagement").Element("id").Value
                            End If
                        End If
                    End If

                    For Each element In elements
                        If element.HasElements Then
                            If element.Element("action").Value = "1" Or (element.Element("action").Value.ToLower = "create") Then
                                sbfi = New ApiEngFixedFeeItemSplitBillOverride
                                sbfi.CPConnection = mCPCon
                                sbfi.SetPropertiesByXML(element.ToString)
                                sbfi.MainEngagement.Id = sEngagementIdForSFI
                            Else
                                If Not _EngFFISplitBillOverrides Is Nothing Then
                                    If _EngFFISplitBillOverrides.Count > 0 Then
                                        ' GetSubItemId receives sEngagementIdForSFI before the
                                        ' splitengagementid lookup.
                                        GetSubItemId(element, "SFI", sEngagementIdForSFI)
                                        If Not element.Element("splitengagementid") Is Nothing Then
                                            vid = element.Element("splitengagementid").Value.ToLower
                                            sbfi = _EngFFISplitBillOverrides.Find(FindSBFIId)
                                            If sbfi Is Nothing Then
                                                If ((vid = "") And (element.Element("action").Value = "2" Or (element.Element("action").Value.ToLower = "update"))) Then
                                                    'do nothing 
                                                Else
                                                    sbfi = New ApiEngFixedFeeItemSplitBillOverride
                                                    sbfi.CPConnection = mCPCon
                                                    sbfi.MainEngagement.Id = sEngagementIdForSFI
                                                    sbfi.SetPropertiesByXML(element.ToString)
                                                End If
                                            Else
                                                sbfi.CPConnection = mCPCon
                                                sbfi.MainEngagement.Id = sEngagementIdForSFI
                                                sbfi.SetPropertiesByXML(element.ToString, True)
                                            End If
                                        Else
                                            sbfi = New ApiEngFixedFeeItemSplitBillOverride
                                            sbfi.CPConnection = mCPCon
                                            sbfi.SetPropertiesByXML(element.ToString)
                                            sbfi.MainEngagement.Id = sEngagementIdForSFI
                                        End If
                                    Else
                                        sbfi = New ApiEngFixedFeeItemSplitBillOverride
                                        sbfi.CPConnection = mCPCon
                                        sbfi.SetPropertiesByXML(element.ToString)
                                        sbfi.MainEngagement.Id = sEngagementIdForSFI
                                    End If
                                Else
                                    sbfi = New ApiEngFixedFeeItemSplitBillOverride
                                    sbfi.CPConnection = mCPCon
                                    sbfi.SetPropertiesByXML(element.ToString)
                                    sbfi.MainEngagement.Id = sEngagementIdForSFI
                                End If
                            End If
                            If Not sbfi Is Nothing Then
                                _NewFFSplitBillingPercentageTotal += sbfi.Percentage
                                sbflist1.Add(sbfi)
                            End If
                            sbfi = Nothing
                        End If
                    Next

                    _EngFFISplitBillOverrides = sbflist1
                    sbflist1 = Nothing
                    elements = Nothing
                Else
                    _EngFFISplitBillOverrides = Nothing
                End If
            Else
                _EngFFISplitBillOverrides = Nothing
            End If
            'End: Engagement fixed fee item's split bill logic

            If bOriginal = False Then
                'Resources allowed view
                If Not mXmlDoc.Element("resourcesallowedview") Is Nothing Then
                    ' Allowed resources are read only for incoming requests; with bOriginal True
                    ' both lists keep their current values. a counts filled slots and is still 0
                    ' from its declaration here.
                    elements = mXmlDoc.Element("resourcesallowedview").Elements("resourceallowedview").Select(Function(newItem) newItem)
                    ' Count enumerates the children once. With none, the sizing ReDim is skipped,
                    ' and the trim below still produces an empty array.
                    If elements.Count > 0 Then
                        ' The array is sized to all children, filled only from those with an id
                        ' child, and trimmed to the filled count afterwards. For example, three
                        ' children where one lacks an id give a three-slot array, a = 2, and a
                        ' final two-element array.
                        ReDim _arrResAllowdView(elements.Count - 1)
                        ' A child without nested elements, or without an id child, leaves its slot
                        ' unused and does not advance a.
                        For Each element In elements
                            If element.HasElements Then
                                If Not element.Element("id") Is Nothing Then
                                    ' The id text is used as given, with no trimming or
                                    ' lowercasing.
                                    _arrResAllowdView(a) = New Identity(element.Element("id").Value)
                                    a = a + 1
                                End If
                            End If

                        Next
                    End If
                    ' With no usable children a is 0, and this produces an empty array, not
                    ' Nothing. So an empty resourcesallowedview section clears the list.
                    ReDim Preserve _arrResAllowdView(a - 1)
                    ' The trimmed array is then handed to the ResourcesAllowedView property.
                    ResourcesAllowedView = _arrResAllowdView
                    elements = Nothing
                End If

                'Resources allowed edit

                a = 0
                ' a was reset just above because the view block left it at its own count.
                If Not mXmlDoc.Element("resourcesallowededit") Is Nothing Then
                    ' The edit list is read exactly like the view list, from resourceallowededit
                    ' children. A missing resourcesallowededit section leaves ResourcesAllowedEdit
                    ' as it was.
                    elements = mXmlDoc.Element("resourcesallowededit").Elements("resourceallowededit").Select(Function(newItem) newItem)
                    If elements.Count > 0 Then
                        ReDim _arrResAllowedEdit(elements.Count - 1)
                        For Each element In elements
                            If element.HasElements Then
                                If Not element.Element("id") Is Nothing Then
                                    _arrResAllowedEdit(a) = New Identity(element.Element("id").Value)
                                    a = a + 1
                                End If
                            End If

                        Next
                    End If
                    ' For example, two resourceallowededit children that both have ids give a = 2
                    ' and a two-element array. A single child without an id gives a = 0 and an
                    ' empty array.
                    ReDim Preserve _arrResAllowedEdit(a - 1)
                    ResourcesAllowedEdit = _arrResAllowedEdit
                    elements = Nothing
                End If
            End If

            If bOriginal = False Then
                ' udf is read only from incoming requests. In original mode the element stays in
                ' place and sxmlUDF is unchanged.
                If Not mXmlDoc.Element("udf") Is Nothing Then
                    ' The first udf seen is stored as it is. Later ones are merged into the stored
                    ' text by TransformUDFXml, which reports through mCPEx. sxmlUDF is a member,
                    ' so it carries across calls on this object.
                    If sxmlUDF = "" Then
                        ' An empty sxmlUDF means nothing has been captured yet on this object. The
                        ' whole udf element, tag included, is then stored as text.
                        sxmlUDF = mXmlDoc.Element("udf").ToString()
                    Else
                        ' TransformUDFXml receives the new udf text first and the stored text
                        ' second, and its result replaces the stored text.
                        sxmlUDF = COMUtility.TransformUDFXml(mXmlDoc.Element("udf").ToString, sxmlUDF, mCPEx)
                    End If
                    ' Once captured, the udf element is removed from the payload, so the caller's
                    ' element no longer holds it.
                    mXmlDoc.Element("udf").Remove()
                End If
            End If

            ' EngagementId is filled from sid only when the object's action is Update and
            ' EngagementId is empty. A non-empty id is kept.
            If _Action = CPObjectAction.Update Then
                'Set the id back
                If Len(EngagementId) = 0 Then
                    EngagementId = sid
                End If
            End If

            ' Reaching this line means every section above completed. Any exception jumps past it,
            ' and CI stays -9.
            CI = 0
        Catch ex As Exception
            ' Any exception ends the load here, including one from a child that lacks an action,
            ' id, rateid or parentfixedfee element. Sections after the failing one are not
            ' processed, and the method returns -9. Collections assigned before the failure keep
            ' their new values, so the object can be left partly loaded.
            xEx.CopyError(ex, True)
        Finally
            ' This runs on success and failure alike. The clone's errors and warnings, such as
            ' -851 and -854, are merged into mCPEx and logs are written before the clone is
            ' disposed.
            mCPEx.CopyError(xEx, False)
            ' Logs are written on every call, whether or not the Try block completed.
            mCPEx.WriteLogs(False)
            ' The clone is disposed only after its contents were copied into mCPEx, and mCPEx
            ' itself stays live.
            xEx.Dispose()
            ' Because the parameter is ByRef, this clears the caller's variable. The
            ' del...ElementList queries hold the section elements directly rather than this
            ' variable, so they can still be enumerated afterwards.
            mXmlDoc = Nothing
        End Try

        ' Callers see 0 for a full load and -9 otherwise. The details of a failure are found only
        ' in mCPEx.
        Return CI
    End Function

#End Region
End Class
