' Fills an opportunity XML document with the values of one stored opportunity and returns it as a
' string. GetByXML takes the caller's XML, or the structure from GetXMLStructure when none is
' given, and works out an opportunity ID. It loads that record into a separate ApiOpportunity
' through GetById on the shared connection. It then walks the children of the opportunity element
' and overwrites each recognized element with the loaded value, while helper methods such as
' GetListOfIdentityNodes and GetFixedFeesNodes rebuild the list elements from scratch. Warnings
' and errors are collected on a clone of mCPEx and are merged back and logged in the Finally block
' on every path.
Imports System.Xml

Partial Public Class ApiOpportunity
    Inherits APIEntityBase
    Implements Base.BusinessBase.IOpportunityBase

    ''' <summary>
    ''' Returns the filled XML string on success. On a missing ID, a failed lookup or any exception,
    ''' it returns the XML as passed in. That is an empty string when sXML was omitted, because the
    ''' return value is captured before the structure default is applied. An explicit sOpportunityId
    ''' takes precedence over any opportunityid element in the XML.
    ''' </summary>
    Public Function GetByXML(Optional ByVal sXML As String = "", Optional ByVal sOpportunityId As String = "") As String
        ' Captures the current frame so SetSource can tag the error object with where it was
        ' raised. The reference is dropped right after that use.
        Dim stkFrame As New StackFrame
        Dim xmlDoc As New XmlDocument
        Dim xmlNodes As XmlNode
        ' Working copy of the error state. All warnings and errors in this call go here and are
        ' merged back into mCPEx only in Finally.
        Dim oldCPEx As ApiException
        Dim iRetVal As Integer
        ' A separate instance receives the loaded record, so GetById does not overwrite this
        ' object's own properties.
        Dim CPOppty As New ApiOpportunity
        Dim sOPPID As String
        ' Holds the result. It starts as the caller's XML and is replaced only after a successful
        ' fill, so every early exit returns the input unchanged.
        Dim sxmlOPPTY As String

        iRetVal = 0
        oldCPEx = mCPEx.Clone

        sOPPID = String.Empty
        ' This is taken before the empty-XML default below, so an omitted sXML gives an empty
        ' result rather than the blank structure when the call fails.
        sxmlOPPTY = sXML

        Try
            oldCPEx.SetSource(stkFrame)
            stkFrame = Nothing

            ' When no XML is supplied, the structure from GetXMLStructure serves as the template,
            ' so the output carries whatever elements that structure declares.
            If (sXML = String.Empty) Then
                sXML = GetXMLStructure()
            End If
            ' The text is passed through CleanXMLString before parsing. XML that still fails to
            ' parse throws here and ends in the Catch block.
            xmlDoc.LoadXml(COMUtility.CleanXMLString(sXML))

            'get opportunity ID
            If sOpportunityId = String.Empty Then
                ' The // path takes the first opportunityid element anywhere in the document. If
                ' there is none, SelectSingleNode yields Nothing and reading InnerXml throws,
                ' which the Catch block records.
                sOPPID = xmlDoc.SelectSingleNode("//opportunityid").InnerXml
            Else
                sOPPID = sOpportunityId
                IsValidId(sOPPID)
            End If

            ' Falls back to this instance's own OpportunityId when neither the parameter nor the
            ' XML gave one, for example when the template's opportunityid element is empty.
            If sOPPID.Length = 0 AndAlso OpportunityId IsNot Nothing Then sOPPID = OpportunityId
            If sOPPID.Length = 0 Then
                ' -7 is recorded as a warning, not an error. Exit Try skips the lookup but still
                ' runs Finally, so the warning reaches mCPEx and the log.
                iRetVal = -7
                oldCPEx.SetWarnings(iRetVal, "Invalid or missing parameter: sOpportunityId")
                Exit Try
            End If

            ' The loader shares this object's connection. GetById returns 0 on success, and any
            ' other code is reported as an error in the Else branch.
            CPOppty.CPConnection = mCPCon
            iRetVal = CPOppty.GetById(sOPPID)

            If (iRetVal = 0) Then
                Dim oRoot As XmlElement = xmlDoc.DocumentElement
                Dim xmlnl As XmlNodeList = Nothing

                ' Only direct children of the first opportunity element are visited. If that
                ' element has no children, the result stays the input XML. If the document has no
                ' opportunity element at all, HasChildNodes is called on Nothing and the Catch
                ' block handles it.
                If xmlDoc.SelectSingleNode("//opportunity").HasChildNodes Then
                    For Each xNode As XmlNode In xmlDoc.SelectSingleNode("//opportunity").ChildNodes
                        ' xmlnl is reset for every element, so compound cases such as customer
                        ' only see their own sub-elements. Leaf elements holding text also get a
                        ' list, but their cases never read it.
                        If xNode.HasChildNodes Then
                            xmlnl = xNode.ChildNodes
                        Else
                            xmlnl = Nothing
                        End If

                        ' The element-name match here is case sensitive, while sub-element names
                        ' below are lowered first. So an element named Customer is skipped, but a
                        ' child named ID is filled. Elements without a matching case keep their
                        ' template content.
                        Select Case xNode.Name
                            Case "createdbyid"
                                ' Creator fields are written unconditionally, with no validity or
                                ' date check, unlike the updater fields below.
                                xNode.InnerText = CPOppty.CreatedBy.ActionPerson.Id
                            Case "createdon"
                                xNode.InnerText = CPOppty.CreatedBy.ActionDate
                            Case "deleted"
                                xNode.InnerText = CPOppty.Deleted.ToString
                            Case "updatedbyid"
                                ' Updater fields are written only when present. An invalid id, or
                                ' a date not after Date.MinValue, leaves the template text in
                                ' place, so a never-updated record does not show the minimum date.
                                If IsValidId(CPOppty.UpdatedBy.ActionPerson.Id) Then xNode.InnerText = CPOppty.UpdatedBy.ActionPerson.Id
                            Case "updatedon"
                                If IsDate(CPOppty.UpdatedBy.ActionDate) Then
                                    If CPOppty.UpdatedBy.ActionDate > Date.MinValue Then xNode.InnerText = CPOppty.UpdatedBy.ActionDate
                                End If
                            Case "opportunityid"
                                ' String properties overwrite the template only when non-empty. An
                                ' empty value keeps whatever the input XML already held.
                                If CPOppty.OpportunityId <> String.Empty Then xNode.InnerText = CPOppty.OpportunityId
                            Case "name"
                                If CPOppty.Name <> String.Empty Then xNode.InnerText = CPOppty.Name
                            Case "alternatename"
                                If CPOppty.AlternateName <> String.Empty Then xNode.InnerText = CPOppty.AlternateName
                            Case "customer"
                                ' Compound elements are filled child by child. The id child is
                                ' written when IsValidId accepts it with True as the second
                                ' argument, and name and alternatename are written when non-empty.
                                ' Any other child is left alone.
                                If Not xmlnl Is Nothing AndAlso xmlnl.Count > 0 Then
                                    For Each xeCust As XmlNode In xmlnl
                                        Select Case xeCust.Name.ToLower
                                            Case "id"
                                                If IsValidId(CPOppty.Customer.Id, True) Then xeCust.InnerText = CPOppty.Customer.Id
                                            Case "name"
                                                If CPOppty.Customer.Name <> String.Empty Then xeCust.InnerText = CPOppty.Customer.Name
                                            Case "alternatename"
                                                If CPOppty.Customer.AlternateName <> String.Empty Then xeCust.InnerText = CPOppty.Customer.AlternateName
                                        End Select
                                    Next
                                End If
                            Case "description"
                                If CPOppty.Description <> String.Empty Then xNode.InnerText = CPOppty.Description

                            Case "salesrep"
                                If Not xmlnl Is Nothing AndAlso xmlnl.Count > 0 Then
                                    For Each xeSR As XmlNode In xmlnl
                                        Select Case xeSR.Name.ToLower
                                            Case "id"
                                                If IsValidId(CPOppty.SalesRep.Id, True) Then xeSR.InnerText = CPOppty.SalesRep.Id
                                            Case "name"
                                                If CPOppty.SalesRep.Name <> String.Empty Then xeSR.InnerText = CPOppty.SalesRep.Name
                                            Case "alternatename"
                                                If CPOppty.SalesRep.AlternateName <> String.Empty Then xeSR.InnerText = CPOppty.SalesRep.AlternateName
                                        End Select
                                    Next
                                End If
                            Case "request"
                                If Not xmlnl Is Nothing AndAlso xmlnl.Count > 0 Then
                                    For Each xeReq As XmlNode In xmlnl
                                        Select Case xeReq.Name.ToLower
                                            Case "id"
                                                If IsValidId(CPOppty.Request.Id, True) Then xeReq.InnerText = CPOppty.Request.Id
                                            Case "name"
                                                If CPOppty.Request.Name <> String.Empty Then xeReq.InnerText = CPOppty.Request.Name
                                        End Select
                                    Next
                                End If
                            Case "primarycontact"
                                If Not xmlnl Is Nothing AndAlso xmlnl.Count > 0 Then
                                    For Each xePC As XmlNode In xmlnl
                                        Select Case xePC.Name.ToLower
                                            Case "id"
                                                If IsValidId(CPOppty.PrimaryContact.Id, True) Then xePC.InnerText = CPOppty.PrimaryContact.Id
                                            Case "name"
                                                If CPOppty.PrimaryContact.Name <> String.Empty Then xePC.InnerText = CPOppty.PrimaryContact.Name
                                        End Select
                                    Next
                                End If
                            Case "opportunitytype"
                                If Not xmlnl Is Nothing AndAlso xmlnl.Count > 0 Then
                                    For Each xeOT As XmlNode In xmlnl
                                        Select Case xeOT.Name.ToLower
                                            Case "id"
                                                If IsValidId(CPOppty.OpportunityType.Id, True) Then xeOT.InnerText = CPOppty.OpportunityType.Id
                                            Case "name"
                                                If CPOppty.OpportunityType.Name <> String.Empty Then xeOT.InnerText = CPOppty.OpportunityType.Name
                                        End Select
                                    Next
                                End If
                            Case "billingoffice"
                                If Not xmlnl Is Nothing AndAlso xmlnl.Count > 0 Then
                                    For Each xeBO As XmlNode In xmlnl
                                        Select Case xeBO.Name.ToLower
                                            Case "id"
                                                If IsValidId(CPOppty.BillingOffice.Id, True) Then xeBO.InnerText = CPOppty.BillingOffice.Id
                                            Case "name"
                                                If CPOppty.BillingOffice.Name <> String.Empty Then xeBO.InnerText = CPOppty.BillingOffice.Name
                                        End Select
                                    Next
                                End If
                            Case "billingtype"
                                If Not xmlnl Is Nothing AndAlso xmlnl.Count > 0 Then
                                    For Each xeBT As XmlNode In xmlnl
                                        Select Case xeBT.Name.ToLower
                                            Case "id"
                                                ' Unlike most compound ids, the billing type id is
                                                ' written without an IsValidId check, so it always
                                                ' replaces the template value.
                                                xeBT.InnerText = CPOppty.BillingType.Id
                                            Case "name"
                                                If CPOppty.BillingType.Name <> String.Empty Then xeBT.InnerText = CPOppty.BillingType.Name
                                        End Select
                                    Next
                                End If
                            Case "fpbillingoffice"
                                If Not xmlnl Is Nothing AndAlso xmlnl.Count > 0 Then
                                    For Each xePBO As XmlNode In xmlnl
                                        Select Case xePBO.Name.ToLower
                                            Case "id"
                                                If IsValidId(CPOppty.FPBillingOffice.Id, True) Then xePBO.InnerText = CPOppty.FPBillingOffice.Id
                                            Case "name"
                                                If CPOppty.FPBillingOffice.Name <> String.Empty Then xePBO.InnerText = CPOppty.FPBillingOffice.Name
                                        End Select
                                    Next
                                End If
                            Case "staffingworkgroup"
                                If Not xmlnl Is Nothing AndAlso xmlnl.Count > 0 Then
                                    For Each xeSWG As XmlNode In xmlnl
                                        Select Case xeSWG.Name.ToLower
                                            Case "id"
                                                If IsValidId(CPOppty.StaffingWorkgroup.Id, True) Then xeSWG.InnerText = CPOppty.StaffingWorkgroup.Id
                                            Case "name"
                                                If CPOppty.StaffingWorkgroup.Name <> String.Empty Then xeSWG.InnerText = CPOppty.StaffingWorkgroup.Name
                                            Case "alternatename"
                                                If CPOppty.StaffingWorkgroup.AlternateName <> String.Empty Then xeSWG.InnerText = CPOppty.StaffingWorkgroup.AlternateName
                                        End Select
                                    Next
                                End If
                            Case "status"
                                If Not xmlnl Is Nothing AndAlso xmlnl.Count > 0 Then
                                    For Each xeStatus As XmlNode In xmlnl
                                        Select Case xeStatus.Name.ToLower
                                            Case "id"
                                                If IsValidId(CPOppty.Status.Id, True) Then xeStatus.InnerText = CPOppty.Status.Id
                                            Case "name"
                                                If CPOppty.Status.Name <> String.Empty Then xeStatus.InnerText = CPOppty.Status.Name
                                        End Select
                                    Next
                                End If
                            Case "probability"
                                ' Numeric and Boolean properties are written unconditionally
                                ' through VB's implicit conversion to text. For example, True
                                ' becomes "True".
                                xNode.InnerText = CPOppty.Probability
                            Case "includeinforecast"
                                xNode.InnerText = CPOppty.IncludeInForecast
                            Case "revenueforecast"
                                xNode.InnerText = CPOppty.RevenueForecast
                            Case "initialclose"
                                ' Close dates are written only when IsDate accepts the property
                                ' value. Otherwise the element keeps its input text.
                                If IsDate(CPOppty.InitialClose) Then xNode.InnerText = CPOppty.InitialClose
                            Case "revisedclose"
                                If IsDate(CPOppty.RevisedClose) Then xNode.InnerText = CPOppty.RevisedClose
                            Case "actualclose"
                                If IsDate(CPOppty.ActualClose) Then xNode.InnerText = CPOppty.ActualClose
                            Case "availabletoall"
                                xNode.InnerText = CPOppty.AvailableToAll
                            Case "outcomewon"
                                xNode.InnerText = CPOppty.OutcomeWon
                            Case "outcomelost"
                                xNode.InnerText = CPOppty.OutcomeLost
                            Case "outcomenodecision"
                                xNode.InnerText = CPOppty.OutcomeNoDecision
                            Case "outcomeother"
                                xNode.InnerText = CPOppty.OutcomeOther
                            Case "awardedtocompetitor"
                                If Not xmlnl Is Nothing AndAlso xmlnl.Count > 0 Then
                                    For Each xeCo As XmlNode In xmlnl
                                        Select Case xeCo.Name.ToLower
                                            Case "id"
                                                If IsValidId(CPOppty.AwardedToCompetitor.Id, True) Then xeCo.InnerText = CPOppty.AwardedToCompetitor.Id
                                            Case "name"
                                                If CPOppty.AwardedToCompetitor.Name <> String.Empty Then xeCo.InnerText = CPOppty.AwardedToCompetitor.Name
                                        End Select
                                    Next
                                End If
                            Case "outcomedescription"
                                If CPOppty.OutcomeDescription <> String.Empty Then xNode.InnerText = CPOppty.OutcomeDescription

                            Case "opportunitycurrency"
                                If Not xmlnl Is Nothing AndAlso xmlnl.Count > 0 Then
                                    For Each xeOC As XmlNode In xmlnl
                                        Select Case xeOC.Name.ToLower
                                            Case "id"
                                                ' The currency id is copied as is, with no validity
                                                ' check, the same as billing type.
                                                xeOC.InnerText = CPOppty.OpportunityCurrency.Id
                                            Case "name"
                                                If CPOppty.OpportunityCurrency.Name <> String.Empty Then xeOC.InnerText = CPOppty.OpportunityCurrency.Name
                                        End Select
                                    Next
                                End If
                            Case "opportunitypriority"
                                If Not xmlnl Is Nothing AndAlso xmlnl.Count > 0 Then
                                    For Each xeOP As XmlNode In xmlnl
                                        Select Case xeOP.Name.ToLower
                                            Case "id"
                                                If IsValidId(CPOppty.OpportunityPriority.Id, True) Then xeOP.InnerText = CPOppty.OpportunityPriority.Id
                                            Case "name"
                                                If CPOppty.OpportunityPriority.Name <> String.Empty Then xeOP.InnerText = CPOppty.OpportunityPriority.Name
                                        End Select
                                    Next
                                End If
                            Case "product"
                                If Not xmlnl Is Nothing AndAlso xmlnl.Count > 0 Then
                                    For Each xePr As XmlNode In xmlnl
                                        Select Case xePr.Name.ToLower
                                            Case "id"
                                                If IsValidId(CPOppty.Product.Id, True) Then xePr.InnerText = CPOppty.Product.Id
                                            Case "name"
                                                If CPOppty.Product.Name <> String.Empty Then xePr.InnerText = CPOppty.Product.Name
                                        End Select
                                    Next
                                End If
                            Case "campaign"
                                If Not xmlnl Is Nothing AndAlso xmlnl.Count > 0 Then
                                    For Each xeCa As XmlNode In xmlnl
                                        Select Case xeCa.Name.ToLower
                                            Case "id"
                                                If IsValidId(CPOppty.Campaign.Id, True) Then xeCa.InnerText = CPOppty.Campaign.Id
                                            Case "name"
                                                If CPOppty.Campaign.Name <> String.Empty Then xeCa.InnerText = CPOppty.Campaign.Name
                                        End Select
                                    Next
                                End If
                            Case "costcenter"
                                If Not xmlnl Is Nothing AndAlso xmlnl.Count > 0 Then
                                    For Each xeCC As XmlNode In xmlnl
                                        Select Case xeCC.Name.ToLower
                                            Case "id"
                                                If IsValidId(CPOppty.CostCenter.Id, True) Then xeCC.InnerText = CPOppty.CostCenter.Id
                                            Case "name"
                                                If CPOppty.CostCenter.Name <> String.Empty Then xeCC.InnerText = CPOppty.CostCenter.Name
                                        End Select
                                    Next
                                End If
                            Case "lockbudget"
                                xNode.InnerText = CPOppty.LockBudget
                            Case "salesteams"
                                ' List elements are found again by XPath, which picks the first
                                ' salesteams element anywhere in the document. RemoveAll then
                                ' drops its children and attributes so stale input entries never
                                ' survive. GetListOfIdentityNodes appends the team entries under
                                ' the element name salesteam, and an empty team leaves an empty
                                ' element.
                                xmlNodes = xmlDoc.SelectSingleNode("//salesteams")
                                xmlNodes.RemoveAll()
                                If CPOppty.SalesTeam.Count > 0 Then GetListOfIdentityNodes(xmlDoc, xmlNodes, CPOppty.SalesTeam, "salesteam")
                            Case "competitors"
                                xmlNodes = xmlDoc.SelectSingleNode("//competitors")
                                xmlNodes.RemoveAll()
                                If CPOppty.Competitors.Count > 0 Then
                                    GetListOfIdentityNodes(xmlDoc, xmlNodes, CPOppty.Competitors, "competitor")
                                End If
                            Case "opportunityfixedfees"
                                ' Same clear-then-rebuild pattern. Each collection has its own
                                ' builder method, and an empty collection leaves the cleared
                                ' element with no rows.
                                xmlNodes = xmlDoc.SelectSingleNode("//opportunityfixedfees")
                                xmlNodes.RemoveAll()
                                If CPOppty.OppFixedFees.Count > 0 Then
                                    GetFixedFeesNodes(xmlDoc, xmlNodes, CPOppty.OppFixedFees)
                                End If
                            Case "opportunityexpenses"
                                xmlNodes = xmlDoc.SelectSingleNode("//opportunityexpenses")
                                xmlNodes.RemoveAll()
                                If CPOppty.OppExpenses.Count > 0 Then
                                    GetExpensesNodes(xmlDoc, xmlNodes, CPOppty.OppExpenses)
                                End If
                            Case "opportunityproducts"
                                xmlNodes = xmlDoc.SelectSingleNode("//opportunityproducts")
                                xmlNodes.RemoveAll()
                                If CPOppty.OppProducts.Count > 0 Then
                                    GetProductsNodes(xmlDoc, xmlNodes, CPOppty.OppProducts)
                                End If
                            Case "opportunityservices"
                                xmlNodes = xmlDoc.SelectSingleNode("//opportunityservices")
                                xmlNodes.RemoveAll()
                                If CPOppty.OppServices.Count > 0 Then
                                    GetServicesNodes(xmlDoc, xmlNodes, CPOppty.OppServices)
                                End If
                            Case "udf"
                                ' UDF data arrives as its own XML string. An empty string or a
                                ' bare root element means there are no values, so the template's
                                ' udf content stays.
                                If CPOppty.sxmlUDF.Length > 0 AndAlso CPOppty.sxmlUDF <> "<root></root>" Then
                                    Dim oXMLD As New XmlDocument
                                    oXMLD.LoadXml(CPOppty.sxmlUDF)
                                    ' Copies the inner content of the first udf element of that
                                    ' string into this node. If the string has no udf element, the
                                    ' access throws and the Catch block records it.
                                    xNode.InnerXml = oXMLD.SelectSingleNode("//udf").InnerXml
                                    oXMLD = Nothing
                                End If
                        End Select
                    Next
                    ' The whole document, including any XML declaration, becomes the result only
                    ' here, after every element has been processed.
                    sxmlOPPTY = xmlDoc.InnerXml
                End If
            Else
                ' GetById's return code becomes the error number, so callers see the loader's own
                ' failure code.
                oldCPEx.SetError(iRetVal, "GetByXML: Error retrieving opportunity data.", True, "")
            End If
        Catch ex As Exception
            ' Any exception is copied into the working error object. The return value stays as it
            ' was, which is the input XML, because the result is only replaced as the last step of
            ' the fill.
            oldCPEx.CopyError(ex, True)
        Finally
            ' Order matters here. The collected state is merged into mCPEx and logged before the
            ' clone is disposed, and this runs on every path, including Exit Try.
            mCPEx.CopyError(oldCPEx, False)
            mCPEx.WriteLogs(False)
            oldCPEx.Dispose()
            xmlDoc = Nothing
            CPOppty = Nothing
            xmlNodes = Nothing
        End Try
        ' Example: GetByXML("", "") with an empty opportunityid in the template and no
        ' OpportunityId on this object returns an empty string and leaves warning -7 in mCPEx.
        Return sxmlOPPTY
    End Function

End Class
