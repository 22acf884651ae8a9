' Fills an XML customer template with the stored values of one customer and returns the filled
' text. GetByXML takes the caller's XML, or the structure from GetXMLStructure when none is given.
' It works out which customer id to load and loads a fresh ApiCustomer over this object's
' connection with GetById. It then walks the children of the template's customer element and
' overwrites text node by node, rebuilding billing offices through GetListOfBillingOfficeNodes and
' copying user-defined fields from a separate XML string. Errors go to a cloned exception object
' that is copied back to the shared mCPEx and logged in the Finally block, and the caller's
' original XML string is returned whenever the template is not rewritten.
Imports System.EnterpriseServices
Imports System.Security.Permissions
Imports Albezo.Base.BusinessBase
Imports Albezo.BusinessServices.CommonServices.ServiceComponents
Imports Albezo.CommonServices.Enumerations
Imports System.Xml

Partial Public Class ApiCustomer
    Inherits APIEntityBase
    Implements Albezo.Base.BusinessBase.ICustomerBase


    ''' <summary>
    ''' Both parameters are optional. An empty sXML means the default template is used, and an empty
    ''' sCustomerId means the id is read from the template's customerid element or, failing that,
    ''' from this object's CustomerId. The result is the filled template on success. On a lookup
    ''' failure, a missing id or an exception it is the sXML text exactly as passed, which is an
    ''' empty string when no template was passed.
    ''' </summary>
    Public Function GetByXML(Optional ByVal sXML As String = "", Optional ByVal sCustomerId As String = "") As String
		' Captures the current stack frame so the error object can record this method as the
		' source of any error it logs.
		Dim voStack As New StackFrame()
		Dim voXML As New XmlDocument()
		Dim voXMLNode As XmlNode
		Dim voChildList As XmlNodeList = Nothing
		' Errors are collected on a clone of the member exception object and merged back into
		' mCPEx only in the Finally block.
		Dim vmCPEx As ApiException = mCPEx.Clone
        Dim voCustomer As New ApiCustomer()
		Dim vsCustomerId As String = String.Empty
		Dim vnRet As Integer = 0
		' Copied before sXML is replaced by the default template below, so every early exit
		' returns the caller's own input rather than the generated structure.
		Dim vsXML As String = sXML

		Try
			' Update local voException reference, so all methods write to the right error log
			vmCPEx.SetSource(voStack)
			voStack = Nothing

			If sXML = String.Empty Then
				sXML = Me.GetXMLStructure()
			End If

			' The text passes through COMUtility.CleanXMLString before parsing; if LoadXml still
			' rejects it, the exception is caught below and the input string is returned
			' unchanged.
			voXML.LoadXml(COMUtility.CleanXMLString(sXML))

			If sCustomerId = String.Empty Then
				' The first customerid element in document order is used. SelectSingleNode returns
				' Nothing when the template has none, and reading InnerXml then raises an
				' exception that ends in the Catch block.
				vsCustomerId = voXML.SelectSingleNode("//customerid").InnerXml
			Else
				' An explicit id passed by the caller takes precedence over any id in the
				' template.
				vsCustomerId = sCustomerId
				COMUtility.IsValidId(vsCustomerId, False)
			End If

			' An empty id, for example from an empty customerid element, falls back to the id
			' already held by this instance.
			If vsCustomerId.Length = 0 Then vsCustomerId = CustomerId
			' If the instance has no id either, the call stops with error code -7. Exit Try skips
			' the lookup but still runs Finally, so the error is logged and the caller's XML comes
			' back unchanged.
			If vsCustomerId Is Nothing OrElse vsCustomerId.Length = 0 Then
				vnRet = -7
				vmCPEx.SetError(vnRet, "Invalid or missing parameter: " & "sCustomerId", False, "")
				Exit Try
			End If

			' The lookup uses a separate ApiCustomer, so this instance's own field values are not
			' overwritten; it borrows this instance's connection.
			voCustomer.CPConnection = Me.mCPCon
			' GetById counts as successful only when it returns 0; any other value is passed on as
			' the error code below.
			vnRet = voCustomer.GetById(vsCustomerId)

			If vnRet = 0 Then
				Dim voRoot As XmlElement = voXML.DocumentElement
				Dim voNode As XmlNode
				Dim voChildrenList As XmlNodeList = Nothing


				' Only the first customer element in the document is filled. If it is missing,
				' SelectSingleNode yields Nothing and the HasChildNodes call throws into the Catch
				' block. If it has no children, the template is left as it was and vsXML is not
				' updated.
				If voXML.SelectSingleNode("//customer").HasChildNodes Then
					For Each voNode In voXML.SelectSingleNode("//customer").ChildNodes
						' voChildrenList holds the nested elements of the current field and is
						' reset to Nothing for leaf fields, so a lookup case never reads the
						' children of an earlier node.
						If voNode.HasChildNodes Then
							voChildrenList = voNode.ChildNodes
						Else
							voChildrenList = Nothing
						End If

						' Field names are matched case-sensitively against lower-case names, so an
						' element named CustomerId would be left untouched. Elements with no
						' matching case keep their template content.
						Select Case voNode.Name
							' The audit fields createdbyid, createdon and deleted are written
							' unconditionally, replacing whatever the template held.
							Case "createdbyid"
								voNode.InnerText = voCustomer.CreatedBy.ActionPerson.Id
							Case "createdon"
								voNode.InnerText = voCustomer.CreatedBy.ActionDate
							Case "deleted"
								voNode.InnerText = voCustomer.Deleted.ToString
							Case "updatedbyid"
								' The updater id and date are written only when they look set: the
								' id must pass IsValidId and the date must be later than
								' Date.MinValue. For example, a customer whose update date is
								' Date.MinValue keeps the template's updatedon text.
								If COMUtility.IsValidId(voCustomer.UpdatedBy.ActionPerson.Id, False) Then
									voNode.InnerText = voCustomer.UpdatedBy.ActionPerson.Id
								End If
							Case "updatedon"
								If IsDate(voCustomer.UpdatedBy.ActionDate) AndAlso voCustomer.UpdatedBy.ActionDate > Date.MinValue Then
									voNode.InnerText = voCustomer.UpdatedBy.ActionDate
								End If

							Case "customerid"
								' Plain text fields follow one rule: a non-empty value replaces
								' the node text, and an empty one leaves the template's text in
								' place. So a template name of x stays x when the stored name is
								' empty, and becomes Acme when the stored name is Acme.
								If voCustomer.CustomerId <> String.Empty Then voNode.InnerText = voCustomer.CustomerId

							Case "name"
								If voCustomer.Name <> String.Empty Then voNode.InnerText = voCustomer.Name
							Case "alternatename"
								If voCustomer.AlternateName <> String.Empty Then voNode.InnerText = voCustomer.AlternateName

							Case "description"
								If voCustomer.Description <> String.Empty Then voNode.InnerText = voCustomer.Description

							Case "userdefinedcustomerid"
								If voCustomer.UserDefinedCustomerId <> String.Empty Then voNode.InnerText = voCustomer.UserDefinedCustomerId

							Case "industrytype"
								' Lookup fields hold id and name child elements. A lookup element
								' with no children is skipped with Continue For, which moves on to
								' the next field of the customer element.
								If (voChildrenList Is Nothing OrElse voChildrenList.Count <= 0) Then Continue For
								For Each voChildNode As XmlNode In voChildrenList
									' Child names are lower-cased before matching, unlike the
									' field names above, so Id or ID inside a lookup is filled
									' too.
									Select Case voChildNode.Name.ToLower()
										Case "id"
											' Lookup ids are written only when IsValidId accepts
											' them with its second argument True; names follow the
											' non-empty rule.
											If COMUtility.IsValidId(voCustomer.IndustryType.Id, True) Then voChildNode.InnerText = voCustomer.IndustryType.Id
										Case "name"
											If voCustomer.IndustryType.Name <> String.Empty Then voChildNode.InnerText = voCustomer.IndustryType.Name
									End Select
								Next

							Case "annualrevenue"
								If (voChildrenList Is Nothing OrElse voChildrenList.Count <= 0) Then Continue For
								For Each voChildNode As XmlNode In voChildrenList
									Select Case voChildNode.Name.ToLower()
										Case "id"
											If COMUtility.IsValidId(voCustomer.AnnualRevenue.Id, True) Then voChildNode.InnerText = voCustomer.AnnualRevenue.Id
										Case "name"
											If voCustomer.AnnualRevenue.Name <> String.Empty Then voChildNode.InnerText = voCustomer.AnnualRevenue.Name
									End Select
								Next

							Case "employees"
								If (voChildrenList Is Nothing OrElse voChildrenList.Count <= 0) Then Continue For
								For Each voChildNode As XmlNode In voChildrenList
									Select Case voChildNode.Name.ToLower()
										Case "id"
											If COMUtility.IsValidId(voCustomer.Employees.Id, True) Then voChildNode.InnerText = voCustomer.Employees.Id
										Case "name"
											If voCustomer.Employees.Name <> String.Empty Then voChildNode.InnerText = voCustomer.Employees.Name
									End Select
								Next

							Case "accountmanager"
								If (voChildrenList Is Nothing OrElse voChildrenList.Count <= 0) Then Continue For
								For Each voChildNode As XmlNode In voChildrenList
									Select Case voChildNode.Name.ToLower()
										Case "id"
											If COMUtility.IsValidId(voCustomer.AccountManager.Id, True) Then voChildNode.InnerText = voCustomer.AccountManager.Id
										Case "name"
											If voCustomer.AccountManager.Name <> String.Empty Then voChildNode.InnerText = voCustomer.AccountManager.Name
										' Person lookups here and in salesrep, telemarketer and
										' parentcustomer also fill an alternatename child, under
										' the same non-empty rule.
										Case "alternatename"
											If voCustomer.AccountManager.AlternateName <> String.Empty Then voChildNode.InnerText = voCustomer.AccountManager.AlternateName
									End Select
								Next

							Case "salesrep"
								If (voChildrenList Is Nothing OrElse voChildrenList.Count <= 0) Then Continue For
								For Each voChildNode As XmlNode In voChildrenList
									Select Case voChildNode.Name.ToLower()
										Case "id"
											If COMUtility.IsValidId(voCustomer.SalesRep.Id, True) Then voChildNode.InnerText = voCustomer.SalesRep.Id
										Case "name"
											If voCustomer.SalesRep.Name <> String.Empty Then voChildNode.InnerText = voCustomer.SalesRep.Name
										Case "alternatename"
											If voCustomer.SalesRep.AlternateName <> String.Empty Then voChildNode.InnerText = voCustomer.SalesRep.AlternateName
									End Select
								Next

							Case "accounttype"
								If (voChildrenList Is Nothing OrElse voChildrenList.Count <= 0) Then Continue For
								For Each voChildNode As XmlNode In voChildrenList
									Select Case voChildNode.Name.ToLower()
										Case "id"
											If COMUtility.IsValidId(voCustomer.AccountType.Id, True) Then voChildNode.InnerText = voCustomer.AccountType.Id
										Case "name"
											If voCustomer.AccountType.Name <> String.Empty Then voChildNode.InnerText = voCustomer.AccountType.Name
									End Select
								Next

							Case "customerstatus"
								If (voChildrenList Is Nothing OrElse voChildrenList.Count <= 0) Then Continue For
								For Each voChildNode As XmlNode In voChildrenList
									Select Case voChildNode.Name.ToLower()
										Case "id"
											If COMUtility.IsValidId(voCustomer.CustomerStatus.Id, True) Then voChildNode.InnerText = voCustomer.CustomerStatus.Id
										Case "name"
											If voCustomer.CustomerStatus.Name <> String.Empty Then voChildNode.InnerText = voCustomer.CustomerStatus.Name
									End Select
								Next

							Case "salesstatus"
								If (voChildrenList Is Nothing OrElse voChildrenList.Count <= 0) Then Continue For
								For Each voChildNode As XmlNode In voChildrenList
									Select Case voChildNode.Name.ToLower()
										Case "id"
											' Sales status is the one top-level lookup whose id is
											' checked only for being non-empty rather than with
											' IsValidId.
											If voCustomer.SalesStatus.Id <> String.Empty Then voChildNode.InnerText = voCustomer.SalesStatus.Id
										Case "name"
											If voCustomer.SalesStatus.Name <> String.Empty Then voChildNode.InnerText = voCustomer.SalesStatus.Name
									End Select
								Next

							Case "salesregion"
								If (voChildrenList Is Nothing OrElse voChildrenList.Count <= 0) Then Continue For
								For Each voChildNode As XmlNode In voChildrenList
									Select Case voChildNode.Name.ToLower()
										Case "id"
											If COMUtility.IsValidId(voCustomer.SalesRegion.Id, True) Then voChildNode.InnerText = voCustomer.SalesRegion.Id
										Case "name"
											If voCustomer.SalesRegion.Name <> String.Empty Then voChildNode.InnerText = voCustomer.SalesRegion.Name
									End Select
								Next

							Case "campaign"
								If (voChildrenList Is Nothing OrElse voChildrenList.Count <= 0) Then Continue For
								For Each voChildNode As XmlNode In voChildrenList
									Select Case voChildNode.Name.ToLower()
										Case "id"
											If COMUtility.IsValidId(voCustomer.Campaign.Id, True) Then voChildNode.InnerText = voCustomer.Campaign.Id
										Case "name"
											If voCustomer.Campaign.Name <> String.Empty Then voChildNode.InnerText = voCustomer.Campaign.Name
									End Select
								Next

							Case "telemarketer"
								If (voChildrenList Is Nothing OrElse voChildrenList.Count <= 0) Then Continue For
								For Each voChildNode As XmlNode In voChildrenList
									Select Case voChildNode.Name.ToLower()
										Case "id"
											If COMUtility.IsValidId(voCustomer.Telemarketer.Id, True) Then voChildNode.InnerText = voCustomer.Telemarketer.Id
										Case "name"
											If voCustomer.Telemarketer.Name <> String.Empty Then voChildNode.InnerText = voCustomer.Telemarketer.Name
										Case "alternatename"
											If voCustomer.Telemarketer.AlternateName <> String.Empty Then voChildNode.InnerText = voCustomer.Telemarketer.AlternateName
									End Select
								Next

							Case "parentcustomer"
								If (voChildrenList Is Nothing OrElse voChildrenList.Count <= 0) Then Continue For
								For Each voChildNode As XmlNode In voChildrenList
									Select Case voChildNode.Name.ToLower()
										Case "id"
											If COMUtility.IsValidId(voCustomer.ParentCustomer.Id, True) Then voChildNode.InnerText = voCustomer.ParentCustomer.Id
										Case "name"
											If voCustomer.ParentCustomer.Name <> String.Empty Then voChildNode.InnerText = voCustomer.ParentCustomer.Name
										Case "alternatename"
											If voCustomer.ParentCustomer.AlternateName <> String.Empty Then voChildNode.InnerText = voCustomer.ParentCustomer.AlternateName
									End Select
								Next

							' The fields from taxexempt through sansurveycustomer are always
							' overwritten with the stored value, unlike the phone fields below,
							' which keep the template text when empty.
							Case "taxexempt"
								voNode.InnerText = voCustomer.TaxExempt

							Case "taxexemptid"
								voNode.InnerText = voCustomer.TaxExemptId

							Case "allowengagement"
								voNode.InnerText = voCustomer.AllowEngagement

							Case "availabletoall"
								voNode.InnerText = voCustomer.AvailableToAll

							Case "reference"
								voNode.InnerText = voCustomer.Reference

							Case "allowreportcard"
								voNode.InnerText = voCustomer.AllowReportCard

							Case "sansurveycustomer"
								voNode.InnerText = voCustomer.SANSurveyCustomer

							' Phone, web site and VAT fields follow the non-empty rule, so an
							' empty stored value keeps the template's text.
							Case "customerservicephone"
								If voCustomer.CustomerServicePhone <> String.Empty Then voNode.InnerText = voCustomer.CustomerServicePhone

							Case "executiveofficephone"
								If voCustomer.ExecutiveOfficePhone <> String.Empty Then voNode.InnerText = voCustomer.ExecutiveOfficePhone

							Case "faxphone"
								If voCustomer.FaxPhone <> String.Empty Then voNode.InnerText = voCustomer.FaxPhone

							Case "hrphone"
								If voCustomer.HRPhone <> String.Empty Then voNode.InnerText = voCustomer.HRPhone

							Case "mainphone"
								If voCustomer.MainPhone <> String.Empty Then voNode.InnerText = voCustomer.MainPhone

							Case "marketingphone"
								If voCustomer.MarketingPhone <> String.Empty Then voNode.InnerText = voCustomer.MarketingPhone

							Case "otherphone"
								If voCustomer.OtherPhone <> String.Empty Then voNode.InnerText = voCustomer.OtherPhone

							Case "salesphone"
								If voCustomer.SalesPhone <> String.Empty Then voNode.InnerText = voCustomer.SalesPhone

							Case "securityphone"
								If voCustomer.SecurityPhone <> String.Empty Then voNode.InnerText = voCustomer.SecurityPhone

							Case "technicalsupportphone"
								If voCustomer.TechnicalSupportPhone <> String.Empty Then voNode.InnerText = voCustomer.TechnicalSupportPhone

							Case "tollfreephone"
								If voCustomer.TollfreePhone <> String.Empty Then voNode.InnerText = voCustomer.TollfreePhone

							Case "website"
								If voCustomer.WebSite <> String.Empty Then voNode.InnerText = voCustomer.WebSite

							Case "vatregnumber"
								If voCustomer.VATRegNumber <> String.Empty Then voNode.InnerText = voCustomer.VATRegNumber

							Case "billingoffices"
								' The node is looked up again from the document root, which yields
								' the first billingoffices element anywhere in the document. That
								' is the current node only when no earlier billingoffices element
								' exists.
								voXMLNode = voXML.SelectSingleNode("//billingoffices")
								' RemoveAll drops every child and attribute of the element, so the
								' template's sample offices never survive; with no billing offices
								' the element is left empty.
								voXMLNode.RemoveAll()

								If voCustomer.BillingOffices.Count > 0 Then
									' The helper receives the document, the cleared parent, the
									' office collection and the element name to use for each
									' entry.
									GetListOfBillingOfficeNodes(voXML, voXMLNode, voCustomer.BillingOffices, "billingoffice")
								End If

							' Addresses are matched to three fixed slots by the id attribute:
							' customeraddress elements with id 1, 2 and 3 take BusinessAddress1,
							' BusinessAddress2 and BusinessAddress3. A slot missing from the
							' template is skipped, and any other customeraddress element, such as
							' one with id 4, is left untouched.
							Case "customeraddresses"

								Dim voAddressNode As XmlNode
								' The relative path searches only direct children of
								' customeraddresses, and the attribute text must be exactly 1.
								voAddressNode = voNode.SelectSingleNode("customeraddress[@id='1']")
								If voAddressNode IsNot Nothing Then


									If voAddressNode.HasChildNodes Then
										For Each voChild As XmlNode In voAddressNode.ChildNodes
											' Address child names are matched case-sensitively.
											' Text replaces a node only when non-empty, and nested
											' state, country and work location elements are filled
											' through their id and name children.
											Select Case (voChild.Name)
												Case "addressline"
                                                    If voCustomer.BusinessAddress1.AddressLine <> String.Empty Then voChild.InnerText = voCustomer.BusinessAddress1.AddressLine
												Case "addressline2"
                                                    If voCustomer.BusinessAddress1.AddressLine2 <> String.Empty Then voChild.InnerText = voCustomer.BusinessAddress1.AddressLine2
												Case "addressline3"
                                                    If voCustomer.BusinessAddress1.AddressLine3 <> String.Empty Then voChild.InnerText = voCustomer.BusinessAddress1.AddressLine3
												Case "city"
                                                    If voCustomer.BusinessAddress1.City <> String.Empty Then voChild.InnerText = voCustomer.BusinessAddress1.City
												Case "stateprovince"
                                                    ' voChildList is the method-level list reused by
                                                    ' every nested address element; it is reassigned
                                                    ' from the current child each time before it is
                                                    ' read, so no list carries over between elements.
                                                    If voChild.HasChildNodes Then voChildList = voChild.ChildNodes Else voChildList = Nothing

                                                    ' Here Continue For belongs to the loop over address
                                                    ' children, so a state element without children only
                                                    ' skips to the next address field.
                                                    If (voChildList Is Nothing OrElse voChildList.Count <= 0) Then Continue For
                                                    For Each voChildNode As XmlNode In voChildList
                                                        Select Case voChildNode.Name.ToLower()
                                                            Case "id"
                                                                ' Only the state id is checked with IsValidId;
                                                                ' country, work location group and work location ids
                                                                ' need only be non-empty.
                                                                If COMUtility.IsValidId(voCustomer.BusinessAddress1.StateProvince.Id, True) Then voChildNode.InnerText = voCustomer.BusinessAddress1.StateProvince.Id
                                                            Case "name"
                                                                If voCustomer.BusinessAddress1.StateProvince.Name <> String.Empty Then voChildNode.InnerText = voCustomer.BusinessAddress1.StateProvince.Name
                                                        End Select
                                                    Next
                                                Case "country"
                                                    If voChild.HasChildNodes Then voChildList = voChild.ChildNodes Else voChildList = Nothing

                                                    If (voChildList Is Nothing OrElse voChildList.Count <= 0) Then Continue For
                                                    For Each voChildNode As XmlNode In voChildList
                                                        Select Case voChildNode.Name.ToLower()
                                                            Case "id"
                                                                If voCustomer.BusinessAddress1.Country.Id <> String.Empty Then voChildNode.InnerText = voCustomer.BusinessAddress1.Country.Id
                                                            Case "name"
                                                                If voCustomer.BusinessAddress1.Country.Name <> String.Empty Then voChildNode.InnerText = voCustomer.BusinessAddress1.Country.Name
                                                        End Select
                                                    Next
                                                Case "postalcode"
                                                    If voCustomer.BusinessAddress1.PostalCode <> String.Empty Then voChild.InnerText = voCustomer.BusinessAddress1.PostalCode
												Case "worklocationgroup"
                                                    If voChild.HasChildNodes Then voChildList = voChild.ChildNodes Else voChildList = Nothing

                                                    If (voChildList Is Nothing OrElse voChildList.Count <= 0) Then Continue For
                                                    For Each voChildNode As XmlNode In voChildList
                                                        Select Case voChildNode.Name.ToLower()
                                                            Case "id"
                                                                If voCustomer.BusinessAddress1.WorkLocationGroup.Id <> String.Empty Then voChildNode.InnerText = voCustomer.BusinessAddress1.WorkLocationGroup.Id
                                                            Case "name"
                                                                If voCustomer.BusinessAddress1.WorkLocationGroup.Name <> String.Empty Then voChildNode.InnerText = voCustomer.BusinessAddress1.WorkLocationGroup.Name
                                                        End Select
                                                    Next
												Case "worklocation"

													' The work location case guards with If rather than
													' Continue For, with the same effect of skipping an
													' element that has no children.
													If voChild.HasChildNodes Then voChildList = voChild.ChildNodes Else voChildList = Nothing

													If Not voChildList Is Nothing AndAlso voChildList.Count > 0 Then
														For Each voChildNode As XmlNode In voChildList
															Select Case voChildNode.Name.ToLower()
																Case "id"
                                                                    If voCustomer.BusinessAddress1.WorkLocation.Id <> String.Empty Then voChildNode.InnerText = voCustomer.BusinessAddress1.WorkLocation.Id
																Case "name"
                                                                    If voCustomer.BusinessAddress1.WorkLocation.Name <> String.Empty Then voChildNode.InnerText = voCustomer.BusinessAddress1.WorkLocation.Name
															End Select
														Next
													End If
											End Select
										Next
									End If
								End If

								' The second slot repeats the first slot's field handling against
								' BusinessAddress2, so a rule change has to be repeated in all
								' three slots to keep them consistent.
								voAddressNode = voNode.SelectSingleNode("customeraddress[@id='2']")
								If voAddressNode IsNot Nothing Then


									If voAddressNode.HasChildNodes Then
										For Each voChild As XmlNode In voAddressNode.ChildNodes
											Select Case (voChild.Name)
												Case "addressline"
                                                    If voCustomer.BusinessAddress2.AddressLine <> String.Empty Then voChild.InnerText = voCustomer.BusinessAddress2.AddressLine
												Case "addressline2"
                                                    If voCustomer.BusinessAddress2.AddressLine2 <> String.Empty Then voChild.InnerText = voCustomer.BusinessAddress2.AddressLine2
												Case "addressline3"
                                                    If voCustomer.BusinessAddress2.AddressLine3 <> String.Empty Then voChild.InnerText = voCustomer.BusinessAddress2.AddressLine3
												Case "city"
                                                    If voCustomer.BusinessAddress2.City <> String.Empty Then voChild.InnerText = voCustomer.BusinessAddress2.City
												Case "stateprovince"
                                                    If voChild.HasChildNodes Then voChildList = voChild.ChildNodes Else voChildList = Nothing

                                                    If (voChildList Is Nothing OrElse voChildList.Count <= 0) Then Continue For
                                                    For Each voChildNode As XmlNode In voChildList
                                                        Select Case voChildNode.Name.ToLower()
                                                            Case "id"
                                                                If COMUtility.IsValidId(voCustomer.BusinessAddress2.StateProvince.Id, True) Then voChildNode.InnerText = voCustomer.BusinessAddress2.StateProvince.Id
                                                            Case "name"
                                                                If voCustomer.BusinessAddress2.StateProvince.Name <> String.Empty Then voChildNode.InnerText = voCustomer.BusinessAddress2.StateProvince.Name
                                                        End Select
                                                    Next
                                                Case "country"
                                                    If voChild.HasChildNodes Then voChildList = voChild.ChildNodes Else voChildList = Nothing

                                                    If (voChildList Is Nothing OrElse voChildList.Count <= 0) Then Continue For
                                                    For Each voChildNode As XmlNode In voChildList
                                                        Select Case voChildNode.Name.ToLower()
                                                            Case "id"
                                                                If voCustomer.BusinessAddress2.Country.Id <> String.Empty Then voChildNode.InnerText = voCustomer.BusinessAddress2.Country.Id
                                                            Case "name"
                                                                If voCustomer.BusinessAddress2.Country.Name <> String.Empty Then voChildNode.InnerText = voCustomer.BusinessAddress2.Country.Name
                                                        End Select
                                                    Next
                                                Case "postalcode"
                                                    If voCustomer.BusinessAddress2.PostalCode <> String.Empty Then voChild.InnerText = voCustomer.BusinessAddress2.PostalCode
												Case "worklocationgroup"
                                                    If voChild.HasChildNodes Then voChildList = voChild.ChildNodes Else voChildList = Nothing

                                                    If (voChildList Is Nothing OrElse voChildList.Count <= 0) Then Continue For
                                                    For Each voChildNode As XmlNode In voChildList
                                                        Select Case voChildNode.Name.ToLower()
                                                            Case "id"
                                                                If voCustomer.BusinessAddress2.WorkLocationGroup.Id <> String.Empty Then voChildNode.InnerText = voCustomer.BusinessAddress2.WorkLocationGroup.Id
                                                            Case "name"
                                                                If voCustomer.BusinessAddress2.WorkLocationGroup.Name <> String.Empty Then voChildNode.InnerText = voCustomer.BusinessAddress2.WorkLocationGroup.Name
                                                        End Select
                                                    Next
												Case "worklocation"

													If voChild.HasChildNodes Then voChildList = voChild.ChildNodes Else voChildList = Nothing

													If Not voChildList Is Nothing AndAlso voChildList.Count > 0 Then
														For Each voChildNode As XmlNode In voChildList
															Select Case voChildNode.Name.ToLower()
																Case "id"
                                                                    If voCustomer.BusinessAddress2.WorkLocation.Id <> String.Empty Then voChildNode.InnerText = voCustomer.BusinessAddress2.WorkLocation.Id
																Case "name"
                                                                    If voCustomer.BusinessAddress2.WorkLocation.Name <> String.Empty Then voChildNode.InnerText = voCustomer.BusinessAddress2.WorkLocation.Name
															End Select
														Next
													End If
											End Select
										Next
									End If
								End If

								' The third slot is filled from BusinessAddress3 with the same
								' rules.
								voAddressNode = voNode.SelectSingleNode("customeraddress[@id='3']")
								If voAddressNode IsNot Nothing Then


									If voAddressNode.HasChildNodes Then
										For Each voChild As XmlNode In voAddressNode.ChildNodes
											Select Case (voChild.Name)
												Case "addressline"
                                                    If voCustomer.BusinessAddress3.AddressLine <> String.Empty Then voChild.InnerText = voCustomer.BusinessAddress3.AddressLine
												Case "addressline2"
                                                    If voCustomer.BusinessAddress3.AddressLine2 <> String.Empty Then voChild.InnerText = voCustomer.BusinessAddress3.AddressLine2
												Case "addressline3"
                                                    If voCustomer.BusinessAddress3.AddressLine3 <> String.Empty Then voChild.InnerText = voCustomer.BusinessAddress3.AddressLine3
												Case "city"
                                                    If voCustomer.BusinessAddress3.City <> String.Empty Then voChild.InnerText = voCustomer.BusinessAddress3.City
												Case "stateprovince"
                                                    If voChild.HasChildNodes Then voChildList = voChild.ChildNodes Else voChildList = Nothing

                                                    If (voChildList Is Nothing OrElse voChildList.Count <= 0) Then Continue For
                                                    For Each voChildNode As XmlNode In voChildList
                                                        Select Case voChildNode.Name.ToLower()
                                                            Case "id"
                                                                If COMUtility.IsValidId(voCustomer.BusinessAddress3.StateProvince.Id, True) Then voChildNode.InnerText = voCustomer.BusinessAddress3.StateProvince.Id
                                                            Case "name"
                                                                If voCustomer.BusinessAddress3.StateProvince.Name <> String.Empty Then voChildNode.InnerText = voCustomer.BusinessAddress3.StateProvince.Name
                                                        End Select
                                                    Next
                                                Case "country"
                                                    If voChild.HasChildNodes Then voChildList = voChild.ChildNodes Else voChildList = Nothing

                                                    If (voChildList Is Nothing OrElse voChildList.Count <= 0) Then Continue For
                                                    For Each voChildNode As XmlNode In voChildList
                                                        Select Case voChildNode.Name.ToLower()
                                                            Case "id"
                                                                If voCustomer.BusinessAddress3.Country.Id <> String.Empty Then voChildNode.InnerText = voCustomer.BusinessAddress3.Country.Id
                                                            Case "name"
                                                                If voCustomer.BusinessAddress3.Country.Name <> String.Empty Then voChildNode.InnerText = voCustomer.BusinessAddress3.Country.Name
                                                        End Select
                                                    Next
                                                Case "postalcode"
                                                    If voCustomer.BusinessAddress3.PostalCode <> String.Empty Then voChild.InnerText = voCustomer.BusinessAddress3.PostalCode
												Case "worklocationgroup"
                                                    If voChild.HasChildNodes Then voChildList = voChild.ChildNodes Else voChildList = Nothing

                                                    If (voChildList Is Nothing OrElse voChildList.Count <= 0) Then Continue For
                                                    For Each voChildNode As XmlNode In voChildList
                                                        Select Case voChildNode.Name.ToLower()
                                                            Case "id"
                                                                If voCustomer.BusinessAddress3.WorkLocationGroup.Id <> String.Empty Then voChildNode.InnerText = voCustomer.BusinessAddress3.WorkLocationGroup.Id
                                                            Case "name"
                                                                If voCustomer.BusinessAddress3.WorkLocationGroup.Name <> String.Empty Then voChildNode.InnerText = voCustomer.BusinessAddress3.WorkLocationGroup.Name
                                                        End Select
                                                    Next
												Case "worklocation"
													If voChild.HasChildNodes Then voChildList = voChild.ChildNodes Else voChildList = Nothing

													If Not voChildList Is Nothing AndAlso voChildList.Count > 0 Then
														For Each voChildNode As XmlNode In voChildList
															Select Case voChildNode.Name.ToLower()
																Case "id"
                                                                    If voCustomer.BusinessAddress3.WorkLocation.Id <> String.Empty Then voChildNode.InnerText = voCustomer.BusinessAddress3.WorkLocation.Id
																Case "name"
                                                                    If voCustomer.BusinessAddress3.WorkLocation.Name <> String.Empty Then voChildNode.InnerText = voCustomer.BusinessAddress3.WorkLocation.Name
															End Select
														Next
													End If
											End Select
										Next
									End If
								End If


							Case "udf"
								' The UDF string is copied only when it has content and is not
								' exactly the empty wrapper <root></root>; any other spelling of
								' an empty root still goes through parsing.
								If voCustomer.sxmlUDF.Length > 0 AndAlso voCustomer.sxmlUDF <> "<root></root>" Then
									Dim voTempXML As XmlDocument = New XmlDocument()
									voTempXML.LoadXml(voCustomer.sxmlUDF)
									' The node's whole content is replaced by the inner markup of
									' the first udf element in the stored XML, so template
									' children are discarded. If the stored XML has no udf
									' element, the Nothing result throws into the Catch block.
									voNode.InnerXml = voTempXML.SelectSingleNode("//udf").InnerXml
									voTempXML = Nothing
								End If

						End Select
					Next
					' The filled document is serialised only here, after every field has been
					' visited; every other path returns the caller's original string.
					vsXML = voXML.InnerXml
				End If
			Else
				' The lookup's own return code is reported as the error code, with a fixed message
				' naming this method.
				vmCPEx.SetError(vnRet, "GetByXML: Error retrieving customer data.", False, "")
			End If
		Catch voEX As Exception
			' Any exception, including XML parse errors and missing template elements, is recorded
			' on the local error object, and the return value stays at the caller's input.
			vmCPEx.CopyError(voEX, True)
		Finally
			' --- set the MC exception object to a valid object. Otherwise we
			' --- might get errors when the VBScript engine terminates.
			mCPEx.CopyError(vmCPEx, False)
			' Logs are written on every path, including success and the early exit for a missing
			' id, after the local errors have been copied into mCPEx.
			mCPEx.WriteLogs(False)
			' The clone is disposed only after its errors have been copied into mCPEx.
			vmCPEx.Dispose()

			voXML = Nothing
			voCustomer = Nothing
            voXMLNode = Nothing
		End Try

		' The function returns by assigning to its own name after the Try block, so the caller
		' sees whatever value vsXML holds at that point.
		GetByXML = vsXML
	End Function
End Class
