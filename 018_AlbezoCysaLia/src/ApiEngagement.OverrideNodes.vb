' Builds child elements under the root "engagement" element of an engagement XML document from an
' ApiEngagement, and looks up an engagement id by UDF value, user-defined id or name. The fill
' methods cover product and fixed fee item split billing overrides, work code and work location
' settings, and resources allowed to view or edit. Each fill method appends to a container element
' that must already exist under "engagement", so the caller creates the skeleton first and then
' calls these methods. Every method clones the shared mCPEx, logs a step, catches any exception
' and records it, then merges the clone back into mCPEx in Finally. Failures are therefore
' reported through mCPEx rather than thrown, and callers must check it after each call.
Imports Albezo.Base.BusinessBase

Partial Public Class ApiEngagement
    Inherits APIEntityBase
    Implements IEngagementBase ' CP 8.2.0.463

#Region "Private Declarations"
#End Region

    ''' <summary>
    ''' Appends one mainengagement identity element and then one engagementproductsplitbilloverride
    ''' element for each item in oEngagement.EngProductSplitBillOverrides, in list order. For
    ''' example, three overrides give mainengagement followed by three override elements inside
    ''' engagementproductsplitbilloverrides. A Nothing or empty list adds nothing at all, not even
    ''' mainengagement. oEngagement is only read here, never reassigned.
    ''' </summary>
    Private Sub GetProSplitBillingOverrideNodes(ByVal xmlDoc As XElement, ByRef oEngagement As ApiEngagement)
        ' Label passed to SetLogs so log entries from this method can be told apart from the fixed
        ' fee item method, which logs the same message text.
        Const CONST_NODE_NAME As String = "[GetProSplitBillingOverrideNodes]"
        ' Works on a clone so this method's source and logs stay separate until the Finally block
        ' merges them into the shared mCPEx.
        Dim mCPEx As ApiException = Me.mCPEx.Clone

        ' Records this method's stack frame as the source for any error the clone collects.
        mCPEx.SetSource(New Diagnostics.StackFrame())
        Dim piCount As Integer

        Dim NodeSelPSBO As XElement
        Dim NodeSelPSBOChildren As XElement

        Dim NodeList As XElement
        ' Guards the mainengagement element so it is written once per call, before the first
        ' override element, and not once per item.
        Dim bNodeCreated As Boolean = False
        ' Holds the engagement's own collection after the assignment below, so it is Nothing when
        ' the engagement has none.
        Dim list As List(Of ApiEngProductSplitBillOverride)

        Dim sIdentityId As String = String.Empty
        Dim sName As String = String.Empty
        Dim sAltName As String = String.Empty

        Dim oep As ApiEngProductSplitBillOverride

        Try

            ' The container engagementproductsplitbilloverrides must already exist under
            ' engagement; if it does not, Element returns Nothing, the first Add throws, and the
            ' Catch records the failure.
            mCPEx.SetLogs(Base.UIBase.CPLogLevelType.ProcessStep, "Load split billing role collection.", CONST_NODE_NAME)

            ' [ CORE-12531 ]
            NodeList = xmlDoc.Element("engagement").Element("engagementproductsplitbilloverrides")
            list = New List(Of ApiEngProductSplitBillOverride)()
            list = oEngagement.EngProductSplitBillOverrides
            If list IsNot Nothing Then
                If list.Count > 0 Then

                    For Each oep In list
                        ' Only the first item supplies mainengagement; MainEngagement on later
                        ' items is never read.
                        If bNodeCreated = False Then
                            ' When the first item has no main engagement the three strings are
                            ' blanked, so the identity element is still written, just with empty
                            ' values.
                            If COMUtility.DBNull2Nothing(oep.MainEngagement) IsNot Nothing Then
                                sIdentityId = oep.MainEngagement.Id.ToString
                                sName = oep.MainEngagement.Name.ToString
                                sAltName = oep.MainEngagement.AlternateName.ToString
                            Else
                                sIdentityId = String.Empty
                                sName = String.Empty
                                sAltName = String.Empty
                            End If

                            NodeSelPSBO = COMUtility.CreateElementsForIdentityField("mainengagement", sIdentityId, sName, sAltName)
                            ' Added directly to the container as a sibling that precedes the
                            ' override elements, not inside any of them.
                            NodeList.Add(NodeSelPSBO)
                            NodeSelPSBO = Nothing
                            bNodeCreated = True
                        End If

                        ' Collects this item's fields; it is appended to the container only after
                        ' all its children are added, at the end of the iteration.
                        NodeSelPSBOChildren = New XElement("engagementproductsplitbilloverride")

                        ' Child node: To add final splitbill engagementid
                        NodeSelPSBO = New XElement("splitengagementid")
                        ' SplitEngagementId goes through ValidatedId with both flags False, and
                        ' the returned text becomes the element value.
                        NodeSelPSBO.Value = COMUtility.ValidatedId(oep.SplitEngagementId, False, False)
                        NodeSelPSBOChildren.Add(NodeSelPSBO)
                        NodeSelPSBO = Nothing

                        'Child node: To add EngagementProduct
                        If COMUtility.DBNull2Nothing(oep.EngagementProduct) IsNot Nothing Then
                            sIdentityId = oep.EngagementProduct.Id.ToString
                            sName = oep.EngagementProduct.Name.ToString
                            sAltName = oep.EngagementProduct.AlternateName.ToString
                        Else
                            sIdentityId = String.Empty
                            sName = String.Empty
                            sAltName = String.Empty
                        End If

                        NodeSelPSBO = COMUtility.CreateElementsForIdentityField("engagementproduct", sIdentityId, sName, sAltName)
                        NodeSelPSBOChildren.Add(NodeSelPSBO)
                        NodeSelPSBO = Nothing

                        'Child node: To add createdbyid
                        NodeSelPSBO = New XElement("createdbyid")
                        ' createdbyid comes from the engagement, not the override item, so every
                        ' override element written in one call carries the same creator id; it is
                        ' empty when the engagement has no CreatedBy.
                        If COMUtility.DBNull2Nothing(oEngagement.CreatedBy) IsNot Nothing Then
                            NodeSelPSBO.Value = COMUtility.ValidatedId(oEngagement.CreatedBy.ActionPerson.Id.ToString, False, False)
                        Else
                            NodeSelPSBO.Value = ""
                        End If
                        NodeSelPSBOChildren.Add(NodeSelPSBO)
                        NodeSelPSBO = Nothing


                        'Child node: To add customer
                        If COMUtility.DBNull2Nothing(oep.Customer) IsNot Nothing Then
                            sIdentityId = oep.Customer.Id.ToString
                            sName = oep.Customer.Name.ToString
                            sAltName = oep.Customer.AlternateName.ToString
                        Else
                            sIdentityId = String.Empty
                            sName = String.Empty
                            sAltName = String.Empty
                        End If
                        NodeSelPSBO = COMUtility.CreateElementsForIdentityField("customer", sIdentityId, sName, sAltName)
                        NodeSelPSBOChildren.Add(NodeSelPSBO)
                        NodeSelPSBO = Nothing

                        'Child node: To add maincontact
                        If COMUtility.DBNull2Nothing(oep.MainContact) IsNot Nothing Then
                            sIdentityId = oep.MainContact.Id.ToString
                            sName = oep.MainContact.Name.ToString
                            sAltName = oep.MainContact.AlternateName.ToString
                        Else
                            sIdentityId = String.Empty
                            sName = String.Empty
                            sAltName = String.Empty
                        End If
                        NodeSelPSBO = COMUtility.CreateElementsForIdentityField("maincontact", sIdentityId, sName, sAltName)
                        NodeSelPSBOChildren.Add(NodeSelPSBO)
                        NodeSelPSBO = Nothing

                        'Child node: To add splityByAmount
                        NodeSelPSBO = New XElement("splitbyamount")
                        ' Assigned without ToString, so VB converts the value to the element text
                        ' implicitly.
                        NodeSelPSBO.Value = oep.SplitByAmount
                        NodeSelPSBOChildren.Add(NodeSelPSBO)
                        NodeSelPSBO = Nothing

                        'Child node: To add Percentage
                        NodeSelPSBO = New XElement("percentage")
                        ' Percentage and amount are written with parameterless ToString, so their
                        ' text follows the default formatting of their types.
                        NodeSelPSBO.Value = oep.Percentage.ToString()
                        NodeSelPSBOChildren.Add(NodeSelPSBO)
                        NodeSelPSBO = Nothing

                        'Child node: To add Amount
                        NodeSelPSBO = New XElement("amount")
                        NodeSelPSBO.Value = oep.Amount.ToString()
                        NodeSelPSBOChildren.Add(NodeSelPSBO)
                        NodeSelPSBO = Nothing

                        'Child node: To add updatedbyid
                        NodeSelPSBO = New XElement("updatedbyid")
                        ' updatedbyid also comes from the engagement, so it is identical across
                        ' all override elements in this call; empty when UpdatedBy is missing.
                        If COMUtility.DBNull2Nothing(oEngagement.UpdatedBy) IsNot Nothing Then
                            NodeSelPSBO.Value = COMUtility.ValidatedId(oEngagement.UpdatedBy.ActionPerson.Id.ToString, False, False)
                        Else
                            NodeSelPSBO.Value = ""
                        End If
                        NodeSelPSBOChildren.Add(NodeSelPSBO)
                        NodeSelPSBO = Nothing

                        'create the action XElement
                        NodeSelPSBO = New XElement("action")
                        ' Each override element gets the Modify action; nothing on the item
                        ' changes it.
                        NodeSelPSBO.Value = ApiActionType.Modify
                        NodeSelPSBOChildren.Add(NodeSelPSBO)
                        NodeSelPSBO = Nothing

                        ' Appended after mainengagement and after any earlier override elements,
                        ' so document order matches list order.
                        NodeList.Add(NodeSelPSBOChildren)

                        piCount = piCount + 1
                    Next
                End If
            End If

        Catch ex As Exception
            ' The section label and error -843 go onto the shared mCPEx, while the exception
            ' details go into the clone; after Finally both are on mCPEx.
            Me.mCPEx.SetError(-843, "[Engagement Product Split Billing Override]", True, "")
            mCPEx.CopyError(ex, True)
        Finally
            ' Runs on success and failure alike: merges the clone into the shared mCPEx, writes
            ' the clone's logs and drops it. Any elements added before a failure remain in the
            ' document.
            Me.mCPEx.CopyError(mCPEx, False)
            mCPEx.WriteLogs(False)
            mCPEx = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Same shape as the product split billing method, but reads EngFFISplitBillOverrides and
    ''' writes engagementfixedfeeitemsplitbilloverride elements into
    ''' engagementfixedfeeitemsplitbilloverrides. Each override element starts with parentfixedfee
    ''' ahead of splitengagementid and uses engagementfixedfee where the product method has
    ''' engagementproduct. A Nothing or empty list writes nothing.
    ''' </summary>
    Private Sub GetFFISplitBillingOverrideNodes(ByVal xmlDoc As XElement, ByRef oEngagement As ApiEngagement)
        Const CONST_NODE_NAME As String = "[GetFFISplitBillingOverrideNodes]"
        Dim mCPEx As ApiException = Me.mCPEx.Clone

        mCPEx.SetSource(New Diagnostics.StackFrame())
        Dim piCount As Integer

        Dim NodeSelPSBO As XElement
        Dim NodeSelPSBOChildren As XElement

        Dim NodeList As XElement
        Dim bNodeCreated As Boolean = False
        Dim list As List(Of ApiEngFixedFeeItemSplitBillOverride)

        Dim sIdentityId As String = String.Empty
        Dim sName As String = String.Empty
        Dim sAltName As String = String.Empty

        Dim oep As ApiEngFixedFeeItemSplitBillOverride

        Try

            ' Logs the same message as the product method; CONST_NODE_NAME is what distinguishes
            ' them. The target container must already exist or the first Add throws into the
            ' Catch.
            mCPEx.SetLogs(Base.UIBase.CPLogLevelType.ProcessStep, "Load split billing role collection.", CONST_NODE_NAME)

            ' [ CORE-12531 ]
            NodeList = xmlDoc.Element("engagement").Element("engagementfixedfeeitemsplitbilloverrides")
            list = New List(Of ApiEngFixedFeeItemSplitBillOverride)()
            list = oEngagement.EngFFISplitBillOverrides
            If list IsNot Nothing Then
                If list.Count > 0 Then

                    For Each oep In list
                        ' As in the product method, only the first item's MainEngagement is
                        ' written, once, before any override element.
                        If bNodeCreated = False Then
                            If COMUtility.DBNull2Nothing(oep.MainEngagement) IsNot Nothing Then
                                sIdentityId = oep.MainEngagement.Id.ToString
                                sName = oep.MainEngagement.Name.ToString
                                sAltName = oep.MainEngagement.AlternateName.ToString
                            Else
                                sIdentityId = String.Empty
                                sName = String.Empty
                                sAltName = String.Empty
                            End If

                            NodeSelPSBO = COMUtility.CreateElementsForIdentityField("mainengagement", sIdentityId, sName, sAltName)
                            NodeList.Add(NodeSelPSBO)
                            NodeSelPSBO = Nothing
                            bNodeCreated = True
                        End If

                        ' Per-item wrapper, appended to the container only after all its children
                        ' are filled in.
                        NodeSelPSBOChildren = New XElement("engagementfixedfeeitemsplitbilloverride")

                        'Child node: To add parent fixed fee
                        If COMUtility.DBNull2Nothing(oep.ParentFixedFee) IsNot Nothing Then
                            sIdentityId = oep.ParentFixedFee.Id.ToString
                            sName = oep.ParentFixedFee.Name.ToString
                            sAltName = oep.ParentFixedFee.AlternateName.ToString
                        Else
                            sIdentityId = String.Empty
                            sName = String.Empty
                            sAltName = String.Empty
                        End If

                        NodeSelPSBO = COMUtility.CreateElementsForIdentityField("parentfixedfee", sIdentityId, sName, sAltName)
                        NodeSelPSBOChildren.Add(NodeSelPSBO)
                        NodeSelPSBO = Nothing

                        ' Child node: To add final splitbill engagementid
                        NodeSelPSBO = New XElement("splitengagementid")
                        ' Same ValidatedId call and flags as the product method.
                        NodeSelPSBO.Value = COMUtility.ValidatedId(oep.SplitEngagementId, False, False)
                        NodeSelPSBOChildren.Add(NodeSelPSBO)
                        NodeSelPSBO = Nothing

                        'Child node: To add Engagement Fixed Fee
                        If COMUtility.DBNull2Nothing(oep.EngagementFixedFee) IsNot Nothing Then
                            sIdentityId = oep.EngagementFixedFee.Id.ToString
                            sName = oep.EngagementFixedFee.Name.ToString
                            sAltName = oep.EngagementFixedFee.AlternateName.ToString
                        Else
                            sIdentityId = String.Empty
                            sName = String.Empty
                            sAltName = String.Empty
                        End If

                        NodeSelPSBO = COMUtility.CreateElementsForIdentityField("engagementfixedfee", sIdentityId, sName, sAltName)
                        NodeSelPSBOChildren.Add(NodeSelPSBO)
                        NodeSelPSBO = Nothing

                        'Child node: To add createdbyid
                        NodeSelPSBO = New XElement("createdbyid")
                        ' Creator id is taken from the engagement, so it repeats unchanged in
                        ' every fixed fee override element of this call.
                        If COMUtility.DBNull2Nothing(oEngagement.CreatedBy) IsNot Nothing Then
                            NodeSelPSBO.Value = COMUtility.ValidatedId(oEngagement.CreatedBy.ActionPerson.Id.ToString, False, False)
                        Else
                            NodeSelPSBO.Value = ""
                        End If
                        NodeSelPSBOChildren.Add(NodeSelPSBO)
                        NodeSelPSBO = Nothing

                        'Child node: To add customer
                        If COMUtility.DBNull2Nothing(oep.Customer) IsNot Nothing Then
                            sIdentityId = oep.Customer.Id.ToString
                            sName = oep.Customer.Name.ToString
                            sAltName = oep.Customer.AlternateName.ToString
                        Else
                            sIdentityId = String.Empty
                            sName = String.Empty
                            sAltName = String.Empty
                        End If
                        NodeSelPSBO = COMUtility.CreateElementsForIdentityField("customer", sIdentityId, sName, sAltName)
                        NodeSelPSBOChildren.Add(NodeSelPSBO)
                        NodeSelPSBO = Nothing

                        'Child node: To add maincontact
                        If COMUtility.DBNull2Nothing(oep.MainContact) IsNot Nothing Then
                            sIdentityId = oep.MainContact.Id.ToString
                            sName = oep.MainContact.Name.ToString
                            sAltName = oep.MainContact.AlternateName.ToString
                        Else
                            sIdentityId = String.Empty
                            sName = String.Empty
                            sAltName = String.Empty
                        End If
                        NodeSelPSBO = COMUtility.CreateElementsForIdentityField("maincontact", sIdentityId, sName, sAltName)
                        NodeSelPSBOChildren.Add(NodeSelPSBO)
                        NodeSelPSBO = Nothing

                        'Child node: To add splityByAmount
                        NodeSelPSBO = New XElement("splitbyamount")
                        ' Implicitly converted to the element text, as in the product method.
                        NodeSelPSBO.Value = oep.SplitByAmount
                        NodeSelPSBOChildren.Add(NodeSelPSBO)
                        NodeSelPSBO = Nothing

                        'Child node: To add Percentage
                        NodeSelPSBO = New XElement("percentage")
                        NodeSelPSBO.Value = oep.Percentage.ToString()
                        NodeSelPSBOChildren.Add(NodeSelPSBO)
                        NodeSelPSBO = Nothing

                        'Child node: To add Amount
                        NodeSelPSBO = New XElement("amount")
                        NodeSelPSBO.Value = oep.Amount.ToString()
                        NodeSelPSBOChildren.Add(NodeSelPSBO)
                        NodeSelPSBO = Nothing

                        'Child node: To add updatedbyid
                        NodeSelPSBO = New XElement("updatedbyid")
                        ' Updater id is also from the engagement, not the item, and empty when
                        ' UpdatedBy is missing.
                        If COMUtility.DBNull2Nothing(oEngagement.UpdatedBy) IsNot Nothing Then
                            NodeSelPSBO.Value = COMUtility.ValidatedId(oEngagement.UpdatedBy.ActionPerson.Id.ToString, False, False)
                        Else
                            NodeSelPSBO.Value = ""
                        End If
                        NodeSelPSBOChildren.Add(NodeSelPSBO)
                        NodeSelPSBO = Nothing


                        'create the action XElement
                        NodeSelPSBO = New XElement("action")
                        ' Every fixed fee override element is marked Modify.
                        NodeSelPSBO.Value = ApiActionType.Modify
                        NodeSelPSBOChildren.Add(NodeSelPSBO)
                        NodeSelPSBO = Nothing

                        NodeList.Add(NodeSelPSBOChildren)

                        piCount = piCount + 1
                    Next
                End If
            End If

        Catch ex As Exception
            ' Records -843 with the fixed fee item label on the shared mCPEx; the exception itself
            ' goes into the clone and is merged in Finally.
            Me.mCPEx.SetError(-843, "[Engagement FixedFee Item Split Billing Override]", True, "")
            mCPEx.CopyError(ex, True)
        Finally
            Me.mCPEx.CopyError(mCPEx, False)
            mCPEx.WriteLogs(False)
            mCPEx = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Writes the engagement's single work code settings object as flat children of
    ''' engagementworkcode, with no per-item wrapper. Order is bypassmetadatacheck, engagement,
    ''' allowrtcodeoverride, allworkcodes, createdbyid, defaultworkcode, defaultworkcodecategory,
    ''' updatedbyid, action and sxmlworkcodes. When EngWorkCode is Nothing the container is left
    ''' untouched.
    ''' </summary>
    Private Sub GetWorkCodeNodes(ByVal xmlDoc As XElement, ByRef oEngagement As ApiEngagement)
        Const CONST_NODE_NAME As String = "[GetWorkCodeNodes]"
        Dim mCPEx As ApiException = Me.mCPEx.Clone

        mCPEx.SetSource(New Diagnostics.StackFrame())
        Dim NodeSelWC As XElement
        Dim NodeName As XElement
        Dim oWorkCode As New ApiEngWorkCode
        Dim NodeList As XElement
        Dim sIdentityId As String = String.Empty
        Dim sName As String = String.Empty
        Dim sAltName As String = String.Empty

        Try
            ' engagementworkcode must already exist under engagement; otherwise the first Add
            ' throws and the Catch records error -843.
            mCPEx.SetLogs(Base.UIBase.CPLogLevelType.ProcessStep, "Load work code collection.", CONST_NODE_NAME)

            ' [ CORE-9516 ]
            NodeList = xmlDoc.Element("engagement").Element("engagementworkcode")
            ' The engagement's object replaces the fresh instance, so the Nothing check below sees
            ' the engagement's actual value.
            oWorkCode = oEngagement.EngWorkCode
            If oWorkCode IsNot Nothing Then
                With oWorkCode
                    ' Written as an empty element whenever a work code object exists.
                    NodeName = New XElement("bypassmetadatacheck")
                    NodeName.Value = String.Empty
                    NodeList.Add(NodeName)
                    NodeName = Nothing

                    'Child node, engagement
                    If COMUtility.DBNull2Nothing(.Engagement) IsNot Nothing Then
                        sIdentityId = .Engagement.Id.ToString
                        sName = .Engagement.Name.ToString
                        sAltName = .Engagement.AlternateName.ToString
                    Else
                        sIdentityId = String.Empty
                        sName = String.Empty
                        sAltName = String.Empty
                    End If
                    NodeName = COMUtility.CreateElementsForIdentityField("engagement", sIdentityId, sName, sAltName)
                    NodeList.Add(NodeName)
                    NodeName = Nothing


                    'Child node, RT Code Override
                    NodeName = New XElement("allowrtcodeoverride")
                    ' Flag values are assigned directly and converted to element text implicitly.
                    NodeName.Value = .AllowRTCodeOverride
                    NodeList.Add(NodeName)
                    NodeName = Nothing

                    'Child node, All work code check at engagement level
                    NodeName = New XElement("allworkcodes")
                    NodeName.Value = .AllWorkCodes
                    NodeList.Add(NodeName)
                    NodeName = Nothing

                    'Child node, createdbyid
                    NodeName = New XElement("createdbyid")
                    ' Unlike the split billing methods, the creator id here comes from the work
                    ' code object itself, not from the engagement.
                    If COMUtility.DBNull2Nothing(.CreatedBy) IsNot Nothing Then
                        NodeName.Value = COMUtility.ValidatedId(.CreatedBy.ActionPerson.Id.ToString, False, False)
                    Else
                        NodeName.Value = ""
                    End If
                    NodeList.Add(NodeName)
                    NodeName = Nothing

                    'Child node, default work code
                    If COMUtility.DBNull2Nothing(.DefaultWorkCode) IsNot Nothing Then
                        sIdentityId = .DefaultWorkCode.Id.ToString
                        sName = .DefaultWorkCode.Name.ToString
                        sAltName = .DefaultWorkCode.AlternateName.ToString
                    Else
                        sIdentityId = String.Empty
                        sName = String.Empty
                        sAltName = String.Empty
                    End If
                    NodeName = COMUtility.CreateElementsForIdentityField("defaultworkcode", sIdentityId, sName, sAltName)
                    NodeList.Add(NodeName)
                    NodeName = Nothing

                    'Child node, defaultworkcodecategory
                    If COMUtility.DBNull2Nothing(.DefaultWorkCodeCategory) IsNot Nothing Then
                        sIdentityId = .DefaultWorkCodeCategory.Id.ToString
                        sName = .DefaultWorkCodeCategory.Name.ToString
                        sAltName = .DefaultWorkCodeCategory.AlternateName.ToString
                    Else
                        sIdentityId = String.Empty
                        sName = String.Empty
                        sAltName = String.Empty
                    End If
                    NodeName = COMUtility.CreateElementsForIdentityField("defaultworkcodecategory", sIdentityId, sName, sAltName)

                    NodeList.Add(NodeName)
                    NodeName = Nothing

                    'Child node, updatedbyid
                    NodeName = New XElement("updatedbyid")
                    If COMUtility.DBNull2Nothing(.UpdatedBy) IsNot Nothing Then
                        NodeName.Value = COMUtility.ValidatedId(.UpdatedBy.ActionPerson.Id.ToString, False, False)
                    Else
                        NodeName.Value = ""
                    End If
                    NodeList.Add(NodeName)
                    NodeName = Nothing

                    'Child node: action
                    NodeName = New XElement("action")
                    ' The work code element set is always marked Modify.
                    NodeName.Value = ApiActionType.Modify
                    NodeList.Add(NodeName)
                    NodeName = Nothing

                    'Child node: sxmlworkcodes (for act4)
                    NodeName = New XElement("sxmlworkcodes")
                    ' An empty sxmlworkcodes element is still written when there is no stored XML.
                    ' Otherwise the text is parsed as a single XML element and nested inside it.
                    ' Text that is not one well-formed element makes XElement.Parse throw, so the
                    ' Catch records the error after the earlier children are already in the
                    ' container.
                    If .sxmlWorkCodes IsNot Nothing Then
                        If .sxmlWorkCodes.Length > 0 Then
                            NodeSelWC = XElement.Parse(.sxmlWorkCodes.ToString)
                            NodeName.Add(NodeSelWC)
                        End If
                    End If
                    NodeList.Add(NodeName)
                    NodeName = Nothing

                End With
            End If
        Catch ex As Exception
            Me.mCPEx.SetError(-843, "[Engagement Work Codes]", True, "")
            mCPEx.CopyError(ex, True)
        Finally
            ' Clears the local reference on every path, success or failure.
            oWorkCode = Nothing
            Me.mCPEx.CopyError(mCPEx, False)
            mCPEx.WriteLogs(False)
            mCPEx = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors the work code method for EngWorkLocation, writing flat children into
    ''' engagementworklocation. allowrtlocoverride, alllocations, defaultworklocation and
    ''' defaultworklocationgroup take the positions of the work code fields, and sxmlworklocations
    ''' comes last. Nothing is written when the engagement has no work location object.
    ''' </summary>
    Private Sub GetWorkLocationNodes(ByVal xmlDoc As XElement, ByRef oEngagement As ApiEngagement)
        Const CONST_NODE_NAME As String = "[GetWorkLocationNodes]"
        Dim mCPEx As ApiException = Me.mCPEx.Clone

        mCPEx.SetSource(New Diagnostics.StackFrame())
        Dim NodeSelWC As XElement
        Dim NodeName As XElement
        Dim oWorkLocation As New ApiEngWorkLocation
        Dim NodeList As XElement
        Dim sIdentityId As String = String.Empty
        Dim sName As String = String.Empty
        Dim sAltName As String = String.Empty

        Try
            mCPEx.SetLogs(Base.UIBase.CPLogLevelType.ProcessStep, "Load work location collection.", CONST_NODE_NAME)

            ' This container must already exist; if Element returns Nothing the first Add throws
            ' into the Catch.
            NodeList = xmlDoc.Element("engagement").Element("engagementworklocation")

            oWorkLocation = oEngagement.EngWorkLocation
            If oWorkLocation IsNot Nothing Then
                With oWorkLocation
                    ' Written as an empty element whenever a work location object exists.
                    NodeName = New XElement("bypassmetadatacheck")
                    NodeName.Value = String.Empty
                    NodeList.Add(NodeName)
                    NodeName = Nothing

                    'Child node, engagement
                    If COMUtility.DBNull2Nothing(.Engagement) IsNot Nothing Then
                        sIdentityId = .Engagement.Id.ToString
                        sName = .Engagement.Name.ToString
                        sAltName = .Engagement.AlternateName.ToString
                    Else
                        sIdentityId = String.Empty
                        sName = String.Empty
                        sAltName = String.Empty
                    End If
                    NodeName = COMUtility.CreateElementsForIdentityField("engagement", sIdentityId, sName, sAltName)
                    NodeList.Add(NodeName)
                    NodeName = Nothing


                    'Child node, RT location override
                    NodeName = New XElement("allowrtlocoverride")
                    NodeName.Value = .AllowRTLocOverride
                    NodeList.Add(NodeName)
                    NodeName = Nothing

                    'Child node, all locations check at engagement level
                    NodeName = New XElement("alllocations")
                    NodeName.Value = .AllLocations
                    NodeList.Add(NodeName)
                    NodeName = Nothing

                    'Child node, createdbyid
                    NodeName = New XElement("createdbyid")
                    ' Creator and updater ids come from the work location object, not the
                    ' engagement.
                    If COMUtility.DBNull2Nothing(.CreatedBy) IsNot Nothing Then
                        NodeName.Value = COMUtility.ValidatedId(.CreatedBy.ActionPerson.Id.ToString, False, False)
                    Else
                        NodeName.Value = ""
                    End If
                    NodeList.Add(NodeName)
                    NodeName = Nothing

                    'Child node, default work location
                    If COMUtility.DBNull2Nothing(.DefaultWorkLocation) IsNot Nothing Then
                        sIdentityId = .DefaultWorkLocation.Id.ToString
                        sName = .DefaultWorkLocation.Name.ToString
                        sAltName = .DefaultWorkLocation.AlternateName.ToString
                    Else
                        sIdentityId = String.Empty
                        sName = String.Empty
                        sAltName = String.Empty
                    End If
                    NodeName = COMUtility.CreateElementsForIdentityField("defaultworklocation", sIdentityId, sName, sAltName)
                    NodeList.Add(NodeName)
                    NodeName = Nothing

                    'Child node, default work location group
                    If COMUtility.DBNull2Nothing(.DefaultWorkLocationGroup) IsNot Nothing Then
                        sIdentityId = .DefaultWorkLocationGroup.Id.ToString
                        sName = .DefaultWorkLocationGroup.Name.ToString
                        sAltName = .DefaultWorkLocationGroup.AlternateName.ToString
                    Else
                        sIdentityId = String.Empty
                        sName = String.Empty
                        sAltName = String.Empty
                    End If
                    NodeName = COMUtility.CreateElementsForIdentityField("defaultworklocationgroup", sIdentityId, sName, sAltName)
                    NodeList.Add(NodeName)
                    NodeName = Nothing

                    'Child node, updatedbyid
                    NodeName = New XElement("updatedbyid")
                    If COMUtility.DBNull2Nothing(.UpdatedBy) IsNot Nothing Then
                        NodeName.Value = COMUtility.ValidatedId(.UpdatedBy.ActionPerson.Id.ToString, False, False)
                    Else
                        NodeName.Value = ""
                    End If
                    NodeList.Add(NodeName)
                    NodeName = Nothing

                    'Child node: action
                    NodeName = New XElement("action")
                    NodeName.Value = ApiActionType.Modify
                    NodeList.Add(NodeName)
                    NodeName = Nothing

                    'Child node: sxmlworklocations (for act4)
                    NodeName = New XElement("sxmlworklocations")
                    ' Same rule as work codes: no stored XML yields an empty sxmlworklocations
                    ' element, while malformed text throws during parsing and is recorded by the
                    ' Catch.
                    If .sxmlWorkLocations IsNot Nothing Then
                        If .sxmlWorkLocations.Length > 0 Then
                            NodeSelWC = XElement.Parse(.sxmlWorkLocations.ToString)
                            NodeName.Add(NodeSelWC)
                        End If
                    End If
                    NodeList.Add(NodeName)
                    NodeName = Nothing

                End With
            End If
        Catch ex As Exception
            ' Records -843 with the work location label; the clone holds the exception details
            ' until Finally merges them.
            Me.mCPEx.SetError(-843, "[Engagement Work Locations]", True, "")
            mCPEx.CopyError(ex, True)
        Finally
            oWorkLocation = Nothing
            Me.mCPEx.CopyError(mCPEx, False)
            mCPEx.WriteLogs(False)
            mCPEx = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Adds one resourceallowedview identity element per entry of oEngagement._arrResAllowdView, in
    ''' array order, directly into resourcesallowedview. A Nothing or zero-length array adds
    ''' nothing. No other elements, such as action or createdbyid, are written for this section.
    ''' </summary>
    Private Sub GetResAllowViewNodes(ByVal xmlDoc As XElement, ByRef oEngagement As ApiEngagement)
        Const CONST_NODE_NAME As String = "[GetResAllowViewNodes]"
        Dim NodeName As XElement
        Dim pi As Integer
        Dim NodeList As XElement

        ' The clone is made after the local declarations, but the pattern is the same: separate
        ' logs and source, merged back in Finally.
        Dim mCPEx As ApiException = Me.mCPEx.Clone

        mCPEx.SetSource(New Diagnostics.StackFrame())

        Try
            ' resourcesallowedview must exist under engagement, or the first Add throws.
            mCPEx.SetLogs(Base.UIBase.CPLogLevelType.ProcessStep, "Load resource allowed view collection.", CONST_NODE_NAME)

            ' [ CORE-2489 ]
            NodeList = xmlDoc.Element("engagement").Element("resourcesallowedview")

            If oEngagement._arrResAllowdView IsNot Nothing Then
                If oEngagement._arrResAllowdView.Length > 0 Then
                    ' Zero-based loop over every index; an array of length 2 gives indexes 0 and
                    ' 1.
                    For pi = 0 To oEngagement._arrResAllowdView.Length - 1
                        ' No Nothing check is made per entry, unlike the other methods: a Nothing
                        ' entry makes the member access throw, the Catch records it, and entries
                        ' already added stay in the container.
                        NodeName = COMUtility.CreateElementsForIdentityField("resourceallowedview", oEngagement._arrResAllowdView(pi).Id.ToString, oEngagement._arrResAllowdView(pi).Name.ToString,
                                                                                    oEngagement._arrResAllowdView(pi).AlternateName.ToString)
                        NodeList.Add(NodeName)
                        NodeName = Nothing
                    Next
                End If
            End If
        Catch ex As Exception
            Me.mCPEx.SetError(-843, "[Engagement Resources Allowed View]", True, "")
            mCPEx.CopyError(ex, True)
        Finally
            Me.mCPEx.CopyError(mCPEx, False)
            mCPEx.WriteLogs(False)
            mCPEx = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Same as the allowed-view method but for oEngagement._arrResAllowedEdit, writing
    ''' resourceallowededit identity elements into resourcesallowededit, one per entry in array
    ''' order; a Nothing or empty array writes nothing.
    ''' </summary>
    Private Sub GetResAllowEditNodes(ByVal xmlDoc As XElement, ByRef oEngagement As ApiEngagement)
        Const CONST_NODE_NAME As String = "[GetResAllowEditNodes]"
        Dim NodeName As XElement
        Dim pi As Integer
        Dim NodeList As XElement

        Dim mCPEx As ApiException = Me.mCPEx.Clone

        mCPEx.SetSource(New Diagnostics.StackFrame())

        Try
            mCPEx.SetLogs(Base.UIBase.CPLogLevelType.ProcessStep, "Load resource allowed edit collection.", CONST_NODE_NAME)

            ' [ CORE-2489 ]
            NodeList = xmlDoc.Element("engagement").Element("resourcesallowededit")

            If oEngagement._arrResAllowedEdit IsNot Nothing Then
                If oEngagement._arrResAllowedEdit.Length > 0 Then
                    For pi = 0 To oEngagement._arrResAllowedEdit.Length - 1
                        ' Entries are read without a Nothing check, so a Nothing entry throws into
                        ' the Catch after earlier entries have been added.
                        NodeName = COMUtility.CreateElementsForIdentityField("resourceallowededit", oEngagement._arrResAllowedEdit(pi).Id.ToString, oEngagement._arrResAllowedEdit(pi).Name.ToString,
                                                                                    oEngagement._arrResAllowedEdit(pi).AlternateName.ToString)
                        NodeList.Add(NodeName)
                        NodeName = Nothing
                    Next
                End If
            End If
        Catch ex As Exception
            ' Records -843 with the allowed-edit label on the shared mCPEx.
            Me.mCPEx.SetError(-843, "[Engagement Resources Allowed Edit]", True, "")
            mCPEx.CopyError(ex, True)
        Finally
            Me.mCPEx.CopyError(mCPEx, False)
            mCPEx.WriteLogs(False)
            mCPEx = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Resolves one engagement id as a string, choosing the lookup by priority: a non-empty
    ''' sUDFField wins, then sUserDefinedId, then sName. For example, sUserDefinedId "E1" with sName
    ''' "Acme" and no UDF field queries by UserDefinedEngagementId only and ignores the name.
    ''' Returns an empty string on every failure, with the reason recorded in mCPEx.
    ''' </summary>
    Private Function getEngagementId(ByVal sUserDefinedId As String, ByVal sName As String, ByVal sUDFField As String, ByVal sUDFValue As String) As String
        Dim stacktrace As New StackFrame()
        Dim mCPEx As ApiException = Me.mCPEx.Clone()
        ' Built from mCPCon's connection string with the "SqlClient" provider name before any
        ' validation runs.
        Dim dbAccess As CommonServices.DataAccess.DBAccess = New CommonServices.DataAccess.DBAccess(mCPCon.ConnectionString, "SqlClient")
        Dim params As ArrayList = New ArrayList()
        Dim ds As DataSet = New DataSet()
        Dim sId As String = String.Empty
        Dim sSQL As String = String.Empty

        Try
            mCPEx.SetSource(stacktrace)
            stacktrace = Nothing
            ' The four inputs are logged at Value level before any check, so a rejected call still
            ' shows what was passed.
            mCPEx.SetLogs(Base.UIBase.CPLogLevelType.Value, sUserDefinedId, "sUserDefinedId: ")
            mCPEx.SetLogs(Base.UIBase.CPLogLevelType.Value, sName, "sName: ")
            mCPEx.SetLogs(Base.UIBase.CPLogLevelType.Value, sUDFField, "sUDFField: ")
            mCPEx.SetLogs(Base.UIBase.CPLogLevelType.Value, sUDFValue, "sUDFValue: ")

            ' Len returns 0 for Nothing, so Nothing and empty strings count the same. With no
            ' criteria, error -7 is recorded but execution continues; no branch below builds SQL
            ' in that case, so an empty id is returned.
            If Len(sUserDefinedId) = 0 And Len(sName) = 0 And Len(sUDFField) = 0 Then
                mCPEx.SetError(-7, "", True, "")
            End If

            ' Both run before either lookup path, UDF or SQL.
            InitializeGlobalContext()
            validateConnection()

            If Len(sUDFField) > 0 Then
                If Len(sUDFValue) > 0 Then
                    ' The UDF path does not build SQL here, so sSQL stays empty and the query
                    ' block below is skipped; sId is what GetIdByUDFText returned.
                    sId = GetIdByUDFText(sUDFField, sUDFValue)

                    ' GetIdByUDFText reports failure through the shared mCPEx, so that state is
                    ' checked and copied into the clone, and any returned id is discarded.
                    If Me.mCPEx.HasError() = True Then
                        sId = ""
                        mCPEx.CopyError(Me.mCPEx, True)
                    End If
                Else
                    ' A UDF field with no value is rejected with -7 and its message; no name or
                    ' user-defined id fallback is tried.
                    sId = ""
                    mCPEx.SetError(-7, "The UDF text is required.", True, "")
                End If
            Else
                If Len(sUserDefinedId) > 0 Then
                    ' The id is bound as a parameter rather than joined into the SQL text. Only
                    ' rows with Deleted = 0 and the fixed MainEngagementID literal match, and
                    ' NOLOCK reads without taking shared locks.
                    sSQL = "SELECT EngagementId FROM Engagement WITH (NOLOCK) WHERE MainEngagementID='{00000000-0000-0000-0000-000000000000}' and UserDefinedEngagementId = ? AND Deleted = 0"
                    params.Add(New CommonServices.DataAccess.CPDBParameter("@UserDefinedEngagementId", DbType.String, sUserDefinedId))
                ElseIf Len(sName) > 0 Then
                    ' Same filter as the user-defined id query. Names are not assumed unique, so
                    ' the row count check below handles duplicates.
                    sSQL = "SELECT EngagementId FROM Engagement WITH (NOLOCK) WHERE MainEngagementID='{00000000-0000-0000-0000-000000000000}' and Name = ? AND Deleted = 0"
                    params.Add(New CommonServices.DataAccess.CPDBParameter("@Name", DbType.String, sName))
                End If
            End If

            ' An empty sSQL means the UDF path ran or no usable criterion was given, and sId
            ' already holds the result.
            If Len(sSQL) > 0 Then
                ds = dbAccess.ExecuteDataSet(sSQL, params, CommandType.Text, MissingSchemaAction.Add, 0)
                ' Row count decides the outcome: 0 rows records -10 "cannot be found", exactly 1
                ' returns its first column, and more than 1 records -11. Two engagements named
                ' "Acme" therefore give an empty id and -11.
                If (Not ds Is Nothing And ds.Tables.Count > 0) Then
                    If (ds.Tables(0).Rows.Count() = 0) Then
                        sId = ""
                        mCPEx.SetError(-10, "The engagement cannot be found.", True, "")
                    ElseIf (ds.Tables(0).Rows.Count() = 1) Then
                        ' First column of the only row, the selected EngagementId, converted to
                        ' text.
                        sId = ds.Tables(0).Rows(0).Item(0).ToString
                    ElseIf (ds.Tables(0).Rows.Count() > 1) Then
                        sId = ""
                        mCPEx.SetError(-11, "Either unique userdefinedid or name is required.", True, "")
                    Else
                        sId = ""
                        mCPEx.SetError(-7, "", True, "")
                    End If
                Else
                    sId = ""
                    mCPEx.SetError(-7, "", True, "")
                End If
            End If
        Catch ex As Exception
            ' Any exception blanks the id and copies the exception into the clone.
            sId = ""
            mCPEx.CopyError(ex, False)
        Finally
            ' Merges the clone into the shared mCPEx; here logs are written from the shared
            ' instance rather than the clone.
            Me.mCPEx.CopyError(mCPEx, False)
            Me.mCPEx.WriteLogs(False)
            mCPEx = Nothing

            If Not dbAccess Is Nothing Then dbAccess = Nothing
            If Not ds Is Nothing Then ds = Nothing
            params = Nothing
        End Try

        ' Returned after Finally; the value is empty on every error path.
        Return sId
    End Function

End Class
