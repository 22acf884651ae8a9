' Creates opportunities through the API, either from properties already set on the object (Add) or
' from an XML document (CreateByXML, which fills a fresh instance through SetPropertiesByXML and
' then calls that instance's Add). SetPropertiesByXML maps the opportunity element onto the object
' and rebuilds the fixed fee, product, expense and service collections from their child elements,
' along with each service's fiscal-period distribution and the UDF XML. Add validates the object
' and each child, copies everything into a new CSLA OpportunityEntity, refreshes temporary fiscal
' periods, saves, and then stores UDF data and runs workflow. Each method gathers errors and logs
' on a clone of mCPEx, copies them back in its Finally block and returns a CPErrors code.
Option Strict Off
Option Explicit On
Imports System
Imports System.Text
Imports System.Xml
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase
Imports Albezo.BusinessServices
Imports Albezo.BusinessServices.vb
Imports Albezo.CommonServices
Imports Albezo.CommonServices.BO
Imports Albezo.CommonServices.SSO
Imports Csla
Imports Csla.Validation
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Linq
Imports Albezo.BusinessServices.Opportunity
Imports opp = Albezo.BusinessServices.Opportunity
Imports Albezo.CommonServices.BO.Supports
Imports Csla.Rules


Partial Public Class ApiOpportunity
    Inherits APIEntityBase
    Implements Base.BusinessBase.IOpportunityBase

#Region " IOpportunityBase implementation "

#End Region

    ''' <summary>
    ''' Returns a CPErrors code and, through the ByRef sId, the id of the new opportunity. The order
    ''' of work is: validate the connection and id, validate the object and every child item, build
    ''' and fill the CSLA entity, refresh temporary fiscal periods, save, and then save UDF data and
    ''' run workflow. UDF and workflow only run after a successful save.
    ''' </summary>
    Public Overrides Function Add(Optional ByRef sId As String = "") As Integer

        Dim sMsg As String = String.Empty
        Dim sParam As String = String.Empty
        Dim sNotificationPartnerName As String = String.Empty
        Dim sBillingOfficeId As String = String.Empty

        ' iErr starts as UNKNOWN_ERROR, so any path that never reaches a successful save reports a
        ' failure rather than success.
        Dim iErr As Integer = CPErrors.UNKNOWN_ERROR
        ' Errors and logs for this call go to a private clone. The Finally block merges that clone
        ' back into mCPEx and writes its logs.
        Dim oEx As ApiException = mCPEx.Clone

        oEx.SetSource(New StackFrame)

        Dim sFPBillingOfficeId As String = String.Empty
        Dim populateServiceTmpFiscalPeriods As Boolean = True


        oEx.SetLogs(Base.UIBase.CPLogLevelType.DebugInfo, sId, "[sId]:")

        ' Both action fields are set to Add before validation, AssignValues and the child Populate
        ' calls run.
        _Action = Base.BusinessBase.CPObjectAction.Add
        mAction = Base.BusinessBase.CPObjectAction.Add
        Add = CPErrors.UNKNOWN_ERROR

        Try
            InitializeGlobalContext()
            ' Make sure that the (CP-) connection is valid.
            If validateConnection() = False Then
                iErr = CPErrors.NO_CONNECTION
                oEx.SetError(iErr, "", True, "")
            End If

            ' A caller-supplied id must have a valid id format and must not already exist. With no
            ' id, a new GUID is generated, so the caller never has to choose one.
            If Len(sId) > 0 Then    'User provided a unique Id
                'Confirm the provided id is valid and unique
                If Not COMUtility.IsValidId(sId, False) Then
                    oEx.SetError(CPErrors.INVALID_PROPERTY, "[sId]", True, "")
                End If
                ' OpportunityId is assigned before the Exists check on the next line, which is
                ' given no explicit id.
                OpportunityId = sId
                If Exists("") Then oEx.SetError(CPErrors.INVALID_PROPERTY, "The OpportunityId already exists.", True, "")
            Else
                OpportunityId = COMUtility.Guid2String(Guid.NewGuid)
            End If
            ' Set the Action on the object
            If _CreatedBy Is Nothing OrElse Not COMUtility.IsValidId(_CreatedBy.ActionPerson.Id, False) Then
                _CreatedBy = New Albezo.CommonServices.DataTypes.Signature(mCPCon.AlbezoUserId)
            End If

            ' Add UDF based on action
            If sxmlUDF <> "" Then
                ' The pending UDF XML is tagged with the current action before it is saved in
                ' interSaveUDF after the entity save.
                sxmlUDF = COMUtility.AddActionForUDF(sxmlUDF, mCPEx)
            End If

            ' Check if everything's OK.
            If Not ValidateMe(Nothing) Then
                oEx.SetError(CPErrors.BUSINESS_VALIDATION_ERROR, "Validation failed. Check logs for details", True, "")
            End If
            ' Fixed fees are only validated for billing types F, MH and MD. The same three codes
            ' decide whether fixed fees are populated into the entity further down.
            If (BillingType.Id = "F" Or BillingType.Id = "MH" Or BillingType.Id = "MD") AndAlso OppFixedFees.Count > 0 Then

                For Each ffee As ApiOppFixedFee In OppFixedFees
                    If Not ValidateOppFixedFee(ffee, Nothing) Then
                        oEx.SetError(CPErrors.MILESTONEVALIDN, String.Empty, True, "")
                    End If
                Next
            End If

            ' Check if everything's OK.
            If OppExpenses.Count > 0 Then
                For Each oppE As ApiOppExpense In OppExpenses
                    If Not ValidateOppExpense(oppE, Nothing) Then
                        ' Expense validation failures report the same MILESTONEVALIDN code that
                        ' fixed fees use.
                        oEx.SetError(CPErrors.MILESTONEVALIDN, String.Empty, True, "")
                    End If
                Next
            End If
            ' Check if everything's OK.
            If OppProducts.Count > 0 Then
                For Each oppP As ApiOppProduct In OppProducts
                    If Not ValidateOppProduct(oppP, Nothing) Then
                        oEx.SetError(CPErrors.OPPRODTVALDTN, String.Empty, True, "")
                    End If
                Next
            End If
            ' Check if everything's OK.
            If OppServices.Count > 0 Then
                ' Services need a valid BillingOffice id on the opportunity. Without one,
                ' REQUIREDPROPERTY is recorded before any service is checked.
                If Not COMUtility.IsValidId(BillingOffice.Id, False) Then
                    oEx.SetError(CPErrors.REQUIREDPROPERTY, "[Opportunity Services]", True, "")
                End If
                For Each oppS As ApiOppService In OppServices
                    If Not ValidateOppService(oppS, Nothing) Then
                        oEx.SetError(CPErrors.OPPSERVICE_VALIDATION, String.Empty, True, "")
                    End If
                Next
            End If

            ' The entity is created with the id chosen above, so the key that is saved matches
            ' what is returned in sId.
            _oOpportunityCSLA = OpportunityEntity.NewOpportunity(New Guid(OpportunityId))

            ' AssignValues copies this object's scalar properties onto the new entity. Child
            ' collections are copied separately by the Populate calls below.
            AssignValues(_oOpportunityCSLA)
            If Not _oOpportunityCSLA Is Nothing Then
                ' If the opportunity created with open status then the actualdate should be cleared
                If Not OutcomeLost And Not OutcomeNoDecision And Not OutcomeOther And Not OutcomeWon Then
                    _oOpportunityCSLA.ActualClose = ""
                End If
                ' The creator is re-checked after AssignValues and then stamped with today's date.
                If Not COMUtility.IsValidId(_CreatedBy.ActionPerson.Id, False) Then
                    _CreatedBy = New Albezo.CommonServices.DataTypes.Signature(mCPCon.AlbezoUserId)
                End If
                _CreatedBy.ActionDate = Today

                sMsg = "Added through API: " & COMUtility.Empty2Nothing(mCPVars.GetProperty("HistoryUpdates"), DbType.String, COMUtility.CPRetType.ReturnDataTypeMini, "")

                ' An empty FPBillingOffice id is replaced by _NULLGUID. sBillingOfficeId is later
                ' passed to New Guid, so it must always hold parseable GUID text.
                If FPBillingOffice.Id.Length > 0 Then
                    sBillingOfficeId = FPBillingOffice.Id
                Else
                    sBillingOfficeId = _NULLGUID
                End If

                ' Temporary fiscal periods are populated at most once. The checks run in order
                ' (fixed fees, expenses, products, services), and the first collection with an
                ' item marked Add, Update or Delete makes the call and clears
                ' populateServiceTmpFiscalPeriods. Example: with billing type MH, an FP billing
                ' office set, and two fixed fees marked Add, the call runs here and the expense,
                ' product and service checks are skipped.
                If (BillingType.Id = "F" Or BillingType.Id = "MH" Or BillingType.Id = "MD") AndAlso (OppFixedFees.Count > 0 And Not sBillingOfficeId = _NULLGUID) Then
                    ' Only items whose Action is Delete, Update or Add trigger the refresh. A
                    ' collection holding only items with any other action does not count.
                    If OppFixedFees.FindAll(Function(oppFixedFee) oppFixedFee.Action = Base.BusinessBase.CPObjectAction.Delete OrElse oppFixedFee.Action = Base.BusinessBase.CPObjectAction.Update OrElse oppFixedFee.Action = Base.BusinessBase.CPObjectAction.Add).Count > 0 Then
                        Albezo.BusinessServices.Opportunity.OpportunityCommand.PopulateOpportunityTmpFiscalPeriods(COMUtility.GetGUID(OpportunityId), New Guid(sBillingOfficeId), COMUtility.GetGUID(mCPCon.LoginUser.UserId), True)
                        populateServiceTmpFiscalPeriods = False
                    End If
                End If

                ' Expenses, products and services trigger the refresh even when sBillingOfficeId
                ' is _NULLGUID. The fixed-fee check above requires a real billing office.
                If populateServiceTmpFiscalPeriods Then
                    If (OppExpenses.Count > 0 AndAlso OppExpenses.FindAll(Function(OppExpense) OppExpense.Action = Base.BusinessBase.CPObjectAction.Delete OrElse OppExpense.Action = Base.BusinessBase.CPObjectAction.Update OrElse OppExpense.Action = Base.BusinessBase.CPObjectAction.Add).Count > 0) Then
                        Albezo.BusinessServices.Opportunity.OpportunityCommand.PopulateOpportunityTmpFiscalPeriods(COMUtility.GetGUID(OpportunityId), New Guid(sBillingOfficeId), COMUtility.GetGUID(mCPCon.LoginUser.UserId), True)
                        populateServiceTmpFiscalPeriods = False
                    End If
                End If

                If populateServiceTmpFiscalPeriods Then
                    If (OppProducts.Count > 0 AndAlso OppProducts.FindAll(Function(OppProduct) OppProduct.Action = Base.BusinessBase.CPObjectAction.Delete OrElse OppProduct.Action = Base.BusinessBase.CPObjectAction.Update OrElse OppProduct.Action = Base.BusinessBase.CPObjectAction.Add).Count > 0) Then
                        Albezo.BusinessServices.Opportunity.OpportunityCommand.PopulateOpportunityTmpFiscalPeriods(COMUtility.GetGUID(OpportunityId), New Guid(sBillingOfficeId), COMUtility.GetGUID(mCPCon.LoginUser.UserId), True)
                        populateServiceTmpFiscalPeriods = False
                    End If
                End If

                If populateServiceTmpFiscalPeriods Then
                    If (OppServices.Count > 0 AndAlso OppServices.FindAll(Function(oppService) oppService.Action = Base.BusinessBase.CPObjectAction.Delete OrElse oppService.Action = Base.BusinessBase.CPObjectAction.Update OrElse oppService.Action = Base.BusinessBase.CPObjectAction.Add).Count > 0) Then
                        Albezo.BusinessServices.Opportunity.OpportunityCommand.PopulateOpportunityTmpFiscalPeriods(COMUtility.GetGUID(OpportunityId), New Guid(sBillingOfficeId), COMUtility.GetGUID(mCPCon.LoginUser.UserId), True)
                        populateServiceTmpFiscalPeriods = False
                    End If
                End If

                ' Fixed fees are only copied into the entity for billing types F, MH and MD.
                ' Products, expenses and services are always copied.
                If BillingType.Id = "F" Or BillingType.Id = "MH" Or BillingType.Id = "MD" Then
                    PopulateFixedFees(_oOpportunityCSLA, False)
                End If

                PopulateProducts(_oOpportunityCSLA, False)
                PopulateExpenses(_oOpportunityCSLA, False)
                PopulateServices(_oOpportunityCSLA, False)

                ' CSLA's IsSavable decides whether Save is attempted. Save returns the persisted
                ' instance, which replaces the local reference.
                If _oOpportunityCSLA.IsSavable() Then
                    Try
                        _oOpportunityCSLA = _oOpportunityCSLA.Save()
                        iErr = CPErrors.NO_ERROR
                        sId = OpportunityId
                    Catch ex As Exception
                        ' When Save throws, iErr is still UNKNOWN_ERROR, so the later check takes
                        ' the UNABLE_TO_SAVE_DATA branch.
                        Add = iErr
                        oEx.CopyError(ex, True)
                    End Try
                Else
                    iErr = CPErrors.GENERAL_VALIDATION_ERROR
                    Dim sbRuleBreaks As New StringBuilder()
                    ' When the entity is not savable, every broken rule is listed on its own line
                    ' as "RuleName: x Description: y", and the list is attached to
                    ' GENERAL_VALIDATION_ERROR.
                    For Each rule As Csla.Rules.BrokenRule In CType(_oOpportunityCSLA, CPBusinessBase(Of OpportunityEntity)).GetAllBrokenRules()
                        sbRuleBreaks.AppendFormat("RuleName: {0} Description: {1}", rule.RuleName, rule.Description)
                        sbRuleBreaks.AppendLine()
                    Next
                    oEx.SetError(CPErrors.GENERAL_VALIDATION_ERROR, sbRuleBreaks.ToString(), False, "")
                End If


                If iErr = CPErrors.NO_ERROR Then
                    oEx.SetLogs(CPLogLevelType.InfoStatus, "Successfully saved new opportunity: " & Name, "")
                    ' work on Opportunity custom property
                    iErr = interSaveUDF("", False)
                    If iErr = CPErrors.NO_ERROR Then
                        oEx.SetLogs(CPLogLevelType.InfoStatus, "Saved UDF data for opportunity " & Name, "SaveUDF")
                    Else
                        iErr = CPErrors.UDF_VALIDATION
                        oEx.SetError(iErr, "Opportunity name: " & Name, False, "")
                    End If


                    ' Add Workflow
                    If Not ByPassWorkflow Then
                        iErr = ValidateWorkFlow(1)
                        If iErr <> CPErrors.NO_ERROR Then
                            oEx.SetError(iErr, "Add Workflow failed.", False, "")
                        Else
                            oEx.SetLogs(CPLogLevelType.InfoStatus, "Saved workflow for opportunity: " & Name, "")
                        End If
                    End If
                Else
                    sId = "" 'no guid
                    iErr = CPErrors.UNABLE_TO_SAVE_DATA
                    oEx.SetError(iErr, "", True, "")
                End If
            End If
            ' Add takes the code from the normal flow here. The Finally block may still replace it
            ' with the code held on oEx.
            Add = iErr
        Catch ex As Exception
            ' When an exception escapes, OpportunityId is cleared, so the Finally block hands the
            ' caller an empty sId.
            OpportunityId = ""
            sId = ""
            If Not _oOpportunityCSLA Is Nothing Then
                _oOpportunityCSLA = Nothing
            End If

            If oEx.HasError Then
                oEx.CopyError(oEx, True)
            Else
                oEx.CopyError(ex, True)
            End If
        Finally
            ' Whenever oEx carries an error, its number wins over the local iErr. The returned
            ' code is therefore the error recorded last on the clone.
            If oEx.HasError Then
                iErr = oEx.Number
            End If
            ' sId is always reset from OpportunityId on exit. It holds the new id after a
            ' successful save and is empty after an escaped exception.
            sId = OpportunityId
            Add = iErr
            mCPEx.CopyError(oEx, False)
            oEx.WriteLogs(False)
            oEx = Nothing
            ' The entity reference is dropped on every exit path, so the saved entity is not kept
            ' on this object after Add returns.
            If Not _oOpportunityCSLA Is Nothing Then
                _oOpportunityCSLA = Nothing
            End If
        End Try

    End Function
#Region "Xml Methods"


    ''' <summary>
    ''' Builds a separate ApiOpportunity that shares this object's connection, fills it from the
    ''' opportunity element of the XML, and calls its Add. sId receives the new id, and the return
    ''' value is the first failing code, or the result of Add.
    ''' </summary>
    Public Function CreateByXML(ByVal sXML As String, Optional ByRef sId As String = "") As Integer

        Dim oStack As New StackFrame
        Dim oDoc As New XmlDocument
        Dim oEx As ApiException = mCPEx.Clone
        Dim oCom As New ApiOpportunity
        Dim sOpportunityId As String = String.Empty
        Dim i As Integer = CPErrors.UNKNOWN_ERROR

        Try
            oEx.SetSource(oStack)
            oStack = Nothing
            _Action = Base.BusinessBase.CPObjectAction.Add
            oEx.SetLogs(Base.UIBase.CPLogLevelType.DebugInfo, "sXML", "")
            oEx.SetLogs(Base.UIBase.CPLogLevelType.InfoStatus, "Begin ApiOpportunity.CreateByXML", "CreateByXML")
            oDoc.LoadXml(COMUtility.CleanXMLString(sXML))
            oCom.CPConnection = mCPCon
            ' When the document has no opportunity element, SelectSingleNode returns Nothing and
            ' this test raises, which the Catch records. An opportunity element without children
            ' leaves the code at UNKNOWN_ERROR and records no error.
            If oDoc.SelectSingleNode("//opportunity").HasChildNodes Then
                ' The True argument skips initial(), so the fresh instance is not reset before its
                ' properties are mapped.
                i = oCom.SetPropertiesByXML(oDoc.SelectSingleNode("//opportunity").OuterXml, True)

                If i = CPErrors.NO_ERROR Then
                    i = oCom.Add(sId)
                Else
                    oEx.SetError(i, "Error in CreateByXML.", True, "")
                End If
                ' A failure in either step is recorded again here with the opportunity name. A
                ' property-mapping failure is therefore logged twice.
                If i <> CPErrors.NO_ERROR Then
                    oEx.SetError(i, "Error in ApiOpportunity.CreateByXML for opportunity: " & oCom.Name, True, "")
                Else
                    oEx.SetLogs(Base.UIBase.CPLogLevelType.InfoStatus, "Successful creating opportunity: " & oCom.Name, "Create Opportunity")
                End If
            End If
        Catch ex As Exception
            oEx.CopyError(ex, True)
        Finally
            CreateByXML = i
            mCPEx.CopyError(oEx, False)
            mCPEx.WriteLogs(False)
            oEx.Dispose()
            oDoc = Nothing
            oCom = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Maps an opportunity XML fragment onto this object and its child collections. It returns
    ''' NO_ERROR only when the whole body completes. An invalid or missing-on-update id, or an
    ''' exception, returns the code recorded instead. Warnings do not change the returned code.
    ''' </summary>
    Friend Function SetPropertiesByXML(ByVal sXML As String, Optional ByVal bNotInitialize As Boolean = True) As Integer

        Dim oEx As ApiException = mCPEx.Clone
        Dim oStack As New StackFrame
        Dim oXmlDom, oDoc As New XmlDocument
        Dim sId As String = String.Empty
        Dim i As Integer = CPErrors.UNKNOWN_ERROR
        Dim oXmlElem As XmlNode
        Dim oIds As DataSet = Nothing


        Try
            oEx.SetSource(oStack)
            oStack = Nothing
            ' When the text contains a root wrapper, every root open and close tag is removed
            ' before parsing, so the fragment is read as the opportunity element itself.
            If sXML.LastIndexOf("/root") > 0 Then
                '/root takes too much space. Remove it and leave one for the pasing.
                sXML = sXML.Replace("<root>", String.Empty)
                sXML = sXML.Replace("</root>", String.Empty)
            End If
            oXmlDom.LoadXml(COMUtility.CleanXMLString(sXML))
            ' Internal ids are read from the document before initial() can reset the object. They
            ' are applied later by SetInternalIds.
            oIds = getInternalIds(oXmlDom)
            ' When bNotInitialize is False, the object is reset before mapping. Callers updating
            ' an existing object pass True.
            If bNotInitialize = False Then initial()


            If Not oXmlDom.SelectSingleNode("//opportunityid") Is Nothing Then
                sId = oXmlDom.SelectSingleNode("//opportunityid").InnerText
                ' An id containing the all-zero GUID text is treated as absent. On update, an
                ' absent id falls back to the object's current OpportunityId.
                If sId.IndexOf("00000000-0000-0000-0000-000000000000") <> -1 Then
                    sId = String.Empty
                End If
                If Trim(sId).Length = 0 AndAlso _Action = Base.BusinessBase.CPObjectAction.Update Then
                    sId = OpportunityId
                End If

                If sId.Length > 0 Then
                    If COMUtility.IsValidId(sId, False) Then
                        ' On update the id must already exist, otherwise the method stops with
                        ' CONSTRAINT_VIOLATION. On add, any well-formed id is accepted here, and
                        ' Add checks uniqueness later. An id that is not well formed stops with
                        ' UNKNOWN_ERROR.
                        If _Action = Base.BusinessBase.CPObjectAction.Update Then
                            If Not Exists(sId) Then
                                oEx.SetError(CPErrors.CONSTRAINT_VIOLATION, "Invalid OpportunityId.", False, "")
                                i = CPErrors.CONSTRAINT_VIOLATION
                                Exit Try
                            End If
                        End If
                        OpportunityId = sId
                    Else
                        oEx.SetError(CPErrors.UNKNOWN_ERROR, "Invalid OpportunityId.", False, "")
                        i = CPErrors.UNKNOWN_ERROR
                        Exit Try
                    End If
                End If
            End If

            ' SetInternalIds runs only after OpportunityId has been settled, and before the scalar
            ' fields are mapped from the opportunity node.
            SetInternalIds(oIds, oXmlDom)

            xmlNodeToEntity(oXmlDom.SelectSingleNode("//opportunity"), False)

            ' A numeric bypassmetadatacheck value and a textual one are converted differently, as
            ' signalled by IsNumberCheck. The node is removed once read. When the node is absent,
            ' the metadata check is always done.
            If Not oXmlDom.SelectSingleNode("//bypassmetadatacheck") Is Nothing Then
                Dim sTmp As String = String.Empty
                Dim IsNumberCheck As Boolean = True
                sTmp = oXmlDom.SelectSingleNode("//bypassmetadatacheck").InnerText
                If Not (IsNumeric(sTmp)) Then
                    IsNumberCheck = False
                End If
                BypassMetadataCheck = BypassMetadataCheckConvert(sTmp, IsNumberCheck)
                ' RemoveChild on DocumentElement expects the node to be a direct child of the root
                ' element. Otherwise it throws and the Catch records the error.
                oXmlDom.DocumentElement.RemoveChild(oXmlDom.SelectSingleNode("//bypassmetadatacheck"))
            Else
                BypassMetadataCheck = Albezo.Base.UIBase.CPMetadataCheck.DoCheck
            End If
            If Not oXmlDom.SelectSingleNode("//opportunityfixedfees") Is Nothing Then
                Dim oCollection As New List(Of ApiOppFixedFee)
                Dim oCollectionTmp As ApiOppFixedFee
                With oXmlDom.SelectSingleNode("//opportunityfixedfees")
                    ' Each child collection is consumed by repeatedly taking FirstChild and
                    ' removing it. The loop ends when the container is empty, and non-element
                    ' nodes such as whitespace are removed without being mapped.
                    Do While .ChildNodes.Count > 0
                        oXmlElem = .FirstChild
                        If Not oXmlElem Is Nothing AndAlso oXmlElem.NodeType = XmlNodeType.Element Then
                            ' An item is updated in place, with SetPropertiesByXML given True,
                            ' only when the current list has an entry whose id matches the XML.
                            ' Otherwise a new item is built and initialised, with False.
                            If Not OppFixedFees Is Nothing AndAlso OppFixedFees.Count > 0 Then
                                If Not oXmlElem.SelectSingleNode("//opportunityfixedfeeid") Is Nothing Then
                                    oCollectionTmp = OppFixedFees.Find(Function(oppFixedFee) oppFixedFee.OpportunityFixedFeeId = oXmlElem.SelectSingleNode("//opportunityfixedfeeid").InnerText)
                                    If oCollectionTmp Is Nothing Then
                                        oCollectionTmp = New ApiOppFixedFee
                                        oCollectionTmp.CPConnection = mCPCon
                                        oCollectionTmp.SetPropertiesByXML(oXmlElem.OuterXml, False)
                                    Else
                                        oCollectionTmp.CPConnection = mCPCon
                                        oCollectionTmp.SetPropertiesByXML(oXmlElem.OuterXml, True)
                                    End If
                                Else
                                    oCollectionTmp = New ApiOppFixedFee
                                    oCollectionTmp.CPConnection = mCPCon
                                    oCollectionTmp.SetPropertiesByXML(oXmlElem.OuterXml, False)
                                End If
                            Else
                                oCollectionTmp = New ApiOppFixedFee
                                oCollectionTmp.CPConnection = mCPCon
                                oCollectionTmp.SetPropertiesByXML(oXmlElem.OuterXml, False)
                            End If
                            oCollection.Add(oCollectionTmp)
                        End If
                        .RemoveChild(oXmlElem)
                        oCollectionTmp = Nothing
                    Loop
                    ' The collection is replaced wholesale by the items in the XML. Example: a
                    ' list holding fees A and B, given XML with A and a new C, becomes [A updated,
                    ' C new], and B is no longer in the list.
                    OppFixedFees = oCollection
                    oCollection = Nothing
                End With
            End If

            If Not oXmlDom.SelectSingleNode("//opportunityproducts") Is Nothing Then
                Dim oCollection As New List(Of ApiOppProduct)
                Dim oCollectionTmp As ApiOppProduct
                With oXmlDom.SelectSingleNode("//opportunityproducts")
                    Do While .ChildNodes.Count > 0
                        oXmlElem = .FirstChild
                        If Not oXmlElem Is Nothing AndAlso oXmlElem.NodeType = XmlNodeType.Element Then
                            If Not OppProducts Is Nothing AndAlso OppProducts.Count > 0 Then
                                ' Products follow the same match-or-create pattern as fixed fees,
                                ' keyed by opportunitydetailid, and the product list is likewise
                                ' replaced by what the XML contains.
                                If Not oXmlElem.SelectSingleNode("//opportunitydetailid") Is Nothing Then
                                    oCollectionTmp = OppProducts.Find(Function(oppProduct) oppProduct.OpportunityDetailId = oXmlElem.SelectSingleNode("//opportunitydetailid").InnerText)
                                    If oCollectionTmp Is Nothing Then
                                        oCollectionTmp = New ApiOppProduct
                                        oCollectionTmp.CPConnection = mCPCon
                                        oCollectionTmp.SetPropertiesByXML(oXmlElem.OuterXml, False)
                                    Else
                                        oCollectionTmp.CPConnection = mCPCon
                                        oCollectionTmp.SetPropertiesByXML(oXmlElem.OuterXml, True)
                                    End If
                                Else
                                    oCollectionTmp = New ApiOppProduct
                                    oCollectionTmp.CPConnection = mCPCon
                                    oCollectionTmp.SetPropertiesByXML(oXmlElem.OuterXml, False)
                                End If
                            Else
                                oCollectionTmp = New ApiOppProduct
                                oCollectionTmp.CPConnection = mCPCon
                                oCollectionTmp.SetPropertiesByXML(oXmlElem.OuterXml, False)
                            End If
                            oCollection.Add(oCollectionTmp)
                        End If
                        .RemoveChild(oXmlElem)
                        oCollectionTmp = Nothing
                    Loop
                    OppProducts = oCollection
                    oCollection = Nothing

                End With
            End If

            If Not oXmlDom.SelectSingleNode("//opportunityexpenses") Is Nothing Then
                Dim oCollection As New List(Of ApiOppExpense)
                Dim oCollectionTmp As ApiOppExpense
                With oXmlDom.SelectSingleNode("//opportunityexpenses")
                    Do While .ChildNodes.Count > 0
                        oXmlElem = .FirstChild
                        If Not oXmlElem Is Nothing AndAlso oXmlElem.NodeType = XmlNodeType.Element Then
                            If Not OppExpenses Is Nothing AndAlso OppExpenses.Count > 0 Then
                                ' Expenses are matched on opportunityexpenseid and rebuilt the
                                ' same way, so expenses missing from the XML are dropped from
                                ' OppExpenses.
                                If Not oXmlElem.SelectSingleNode("//opportunityexpenseid") Is Nothing Then
                                    oCollectionTmp = OppExpenses.Find(Function(oppExpense) oppExpense.OpportunityexpenseId = oXmlElem.SelectSingleNode("//opportunityexpenseid").InnerText)
                                    If oCollectionTmp Is Nothing Then
                                        oCollectionTmp = New ApiOppExpense
                                        oCollectionTmp.CPConnection = mCPCon
                                        oCollectionTmp.SetPropertiesByXML(oXmlElem.OuterXml, False)
                                    Else
                                        oCollectionTmp.CPConnection = mCPCon
                                        oCollectionTmp.SetPropertiesByXML(oXmlElem.OuterXml, True)
                                    End If
                                Else
                                    oCollectionTmp = New ApiOppExpense
                                    oCollectionTmp.CPConnection = mCPCon
                                    oCollectionTmp.SetPropertiesByXML(oXmlElem.OuterXml, False)
                                End If
                            Else
                                oCollectionTmp = New ApiOppExpense
                                oCollectionTmp.CPConnection = mCPCon
                                oCollectionTmp.SetPropertiesByXML(oXmlElem.OuterXml, False)
                            End If
                            oCollection.Add(oCollectionTmp)
                        End If
                        .RemoveChild(oXmlElem)
                        oCollectionTmp = Nothing
                    Loop
                    OppExpenses = oCollection
                    oCollection = Nothing

                End With
            End If

            If Not oXmlDom.SelectSingleNode("//opportunityservices") Is Nothing Then
                ' bNewService records whether the current service was created from XML (True) or
                ' matched an existing one (False). Only new services take the append-all
                ' fiscal-period path below.
                Dim bNewService As Boolean = True 'upon service add/update check fiscal period if already added to collection.
                'Upon service addition this will be true
                'Upon Service updation if the service already exists in OppService collection, set it to false and add the FPDistribution to existing service
                Dim oCollection As New List(Of ApiOppService)
                Dim oCollectionTmp As ApiOppService
                With oXmlDom.SelectSingleNode("//opportunityservices")
                    Do While .ChildNodes.Count > 0
                        oXmlElem = .FirstChild
                        If Not oXmlElem Is Nothing AndAlso oXmlElem.NodeType = XmlNodeType.Element Then
                            If Not OppServices Is Nothing AndAlso OppServices.Count > 0 Then
                                If Not oXmlElem.SelectSingleNode("//serviceid") Is Nothing Then
                                    ' Services are matched by serviceid. A matched service keeps
                                    ' its existing fiscal periods and merges the XML distribution
                                    ' into them.
                                    oCollectionTmp = OppServices.Find(Function(oppService) oppService.ServiceId = oXmlElem.SelectSingleNode("//serviceid").InnerText)
                                    If oCollectionTmp Is Nothing Then
                                        oCollectionTmp = New ApiOppService
                                        oCollectionTmp.CPConnection = mCPCon
                                        oCollectionTmp.SetPropertiesByXML(oXmlElem.OuterXml, False)
                                        bNewService = True
                                    Else
                                        oCollectionTmp.CPConnection = mCPCon
                                        oCollectionTmp.SetPropertiesByXML(oXmlElem.OuterXml, True)
                                        bNewService = False 'service already added to the collection
                                        Dim oFPDoc As XmlNode = Nothing
                                        If Not oXmlElem.SelectSingleNode("//fpdistribution") Is Nothing Then
                                            oFPDoc = oXmlElem.SelectSingleNode("//fpdistribution")

                                            ' Fiscal-period distributions need an FP billing
                                            ' office on the opportunity. Without one, a non-empty
                                            ' fpdistribution only raises the CPB_FPB_OFF warning,
                                            ' and its periods are ignored.
                                            If (FPBillingOffice.Id.Length = 0 OrElse FPBillingOffice.Id = _NULLGUID) AndAlso oFPDoc.ChildNodes.Count > 0 Then
                                                oEx.SetWarnings(CPErrors.CPB_FPB_OFF, String.Empty)
                                            Else
                                                Dim fiscalPeriods As New List(Of ApiOppServiceFiscalPeriod)

                                                Do While oFPDoc.ChildNodes.Count > 0
                                                    Dim fpDist As XmlNode = oFPDoc.FirstChild
                                                    Dim fcp As ApiOppServiceFiscalPeriod
                                                    ' For an existing service, each period is matched by
                                                    ' its startdate. A match is updated with the new
                                                    ' flag False, and an unmatched period is created and
                                                    ' appended. Period elements without a startdate are
                                                    ' removed and skipped.
                                                    If fpDist IsNot Nothing AndAlso fpDist.NodeType = XmlNodeType.Element AndAlso fpDist("startdate") IsNot Nothing Then
                                                        fcp = FindServiceFiscalPeriod(oCollectionTmp, CDate(fpDist("startdate").InnerText))
                                                        If fcp IsNot Nothing Then
                                                            fcp.CPConnection = mCPCon
                                                            ' The service's calculation base (whether it is
                                                            ' Discount) and its negotiated billing and cost
                                                            ' rates are passed so the period can compute its own
                                                            ' values.
                                                            fcp.SetPropertiesByXML(fpDist.OuterXml, oCollectionTmp.CalculationBase = ApiOppService.ServiceCalculationBase.Discount, False, oCollectionTmp.NegotiatedBillingRate, oCollectionTmp.NegotiatedCostRate)
                                                        Else
                                                            fcp = New ApiOppServiceFiscalPeriod
                                                            fcp.CPConnection = mCPCon
                                                            fcp.SetPropertiesByXML(fpDist.OuterXml, oCollectionTmp.CalculationBase = ApiOppService.ServiceCalculationBase.Discount, True, oCollectionTmp.NegotiatedBillingRate, oCollectionTmp.NegotiatedCostRate)
                                                            oCollectionTmp.FPDistribution.Add(fcp)
                                                        End If
                                                    End If
                                                    oFPDoc.RemoveChild(fpDist)
                                                    fcp = Nothing
                                                Loop
                                            End If
                                        End If


                                    End If
                                Else
                                    oCollectionTmp = New ApiOppService
                                    oCollectionTmp.CPConnection = mCPCon
                                    oCollectionTmp.SetPropertiesByXML(oXmlElem.OuterXml, False)
                                    bNewService = True
                                End If
                            Else
                                oCollectionTmp = New ApiOppService
                                oCollectionTmp.CPConnection = mCPCon
                                oCollectionTmp.SetPropertiesByXML(oXmlElem.OuterXml, False)
                                bNewService = True
                            End If

                            If bNewService Then
                                Dim oFPDoc As XmlNode = Nothing
                                If Not oXmlElem.SelectSingleNode("//fpdistribution") Is Nothing Then
                                    oFPDoc = oXmlElem.SelectSingleNode("//fpdistribution")

                                    If (FPBillingOffice.Id.Length = 0 OrElse FPBillingOffice.Id = _NULLGUID) AndAlso oFPDoc.ChildNodes.Count > 0 Then
                                        oEx.SetWarnings(CPErrors.CPB_FPB_OFF, String.Empty)
                                    Else
                                        Dim fiscalPeriods As New List(Of ApiOppServiceFiscalPeriod)

                                        ' For a new service every period element is appended as a
                                        ' new fiscal period, with no startdate matching and no
                                        ' startdate requirement.
                                        Do While oFPDoc.ChildNodes.Count > 0
                                            Dim fpDist As XmlNode = oFPDoc.FirstChild
                                            Dim fcp As ApiOppServiceFiscalPeriod
                                            If fpDist IsNot Nothing AndAlso fpDist.NodeType = XmlNodeType.Element Then
                                                fcp = New ApiOppServiceFiscalPeriod
                                                fcp.CPConnection = mCPCon
                                                fcp.SetPropertiesByXML(fpDist.OuterXml, oCollectionTmp.CalculationBase = ApiOppService.ServiceCalculationBase.Discount, True, oCollectionTmp.NegotiatedBillingRate, oCollectionTmp.NegotiatedCostRate)
                                                oCollectionTmp.FPDistribution.Add(fcp)
                                            End If
                                            oFPDoc.RemoveChild(fpDist)
                                            fcp = Nothing
                                        Loop
                                    End If
                                End If
                            End If

                            ' Every service requires the opportunity to have a valid BillingOffice
                            ' id and a BillingType of H, D, MH, MD or F, compared
                            ' case-insensitively. The pipe delimiters force a whole-code match.
                            ' Example: "mh" becomes "|mh|" and is found, while "M" becomes "|M|"
                            ' and is rejected.
                            If Not (Not BillingOffice Is Nothing AndAlso Not BillingType Is Nothing AndAlso COMUtility.IsValidId(BillingOffice.Id, False) AndAlso "|H|D|MH|MD|F|".IndexOf("|" + BillingType.Id + "|", StringComparison.OrdinalIgnoreCase) <> -1) Then
                                oEx.SetError(CPErrors.INVALID_PROPERTY, "Cannot add/update Opportunity Service to services collection without having set valid BillingOffice and BillingType property values at the Opportunity level.", True, "")
                            End If
                            ' The service is added to the new list even when the billing check
                            ' above recorded an error.
                            oCollection.Add(oCollectionTmp)
                        End If
                        .RemoveChild(oXmlElem)
                        oCollectionTmp = Nothing
                    Loop
                    OppServices = oCollection
                    oCollection = Nothing
                End With
            End If

            ' now deal with udf
            If Not oXmlDom.SelectSingleNode("//udf") Is Nothing Then
                ' The first UDF block is stored as-is. Later blocks are merged into the existing
                ' UDF XML through TransformUDFXml. The udf node is then removed from the document.
                If sxmlUDF = "" Then
                    sxmlUDF = oXmlDom.SelectSingleNode("//udf").OuterXml
                Else
                    sxmlUDF = COMUtility.TransformUDFXml(oXmlDom.SelectSingleNode("//udf").OuterXml, sxmlUDF, mCPEx)
                End If
                oXmlDom.DocumentElement.RemoveChild(oXmlDom.SelectSingleNode("//udf"))
            End If
            ' On update with no id established so far, the id read from the XML (possibly empty)
            ' becomes OpportunityId.
            If _Action = Base.BusinessBase.CPObjectAction.Update AndAlso Len(OpportunityId) = 0 Then
                OpportunityId = sId
            End If
            ' Success is only reported after every section has been mapped. Any Exit Try or
            ' exception leaves i at the code set earlier.
            i = CPErrors.NO_ERROR
        Catch ex As Exception
            oEx.CopyError(ex, True)
        Finally
            ' Errors and warnings from this call are merged into mCPEx and logged, whether the
            ' method succeeded or failed.
            mCPEx.CopyError(oEx, False)
            mCPEx.WriteLogs(False)
            oEx.Dispose()
        End Try

        Return i
    End Function


#End Region

End Class
