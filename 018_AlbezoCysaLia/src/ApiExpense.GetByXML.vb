' Fills an expense XML template with values from a stored expense and returns the filled XML as a
' string. GetByXML takes caller XML or a default structure from GetXMLStructure. It takes the
' expense id from the sExpenseId parameter, then the template's expenseid element, then the
' instance's ExpenseId. It loads a separate ApiExpense by that id over the shared mCPCon
' connection and overwrites matching child elements of the expense element. Warnings and errors go
' into a clone of mCPEx, which is merged back and logged in the Finally block on every path.
Imports Albezo.Base
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.BusinessBase.Decorators
Imports Albezo.Base.BusinessBase.APIDecorator
Imports Albezo.Base.ComObject
Imports Albezo.Base.BusinessServices
Imports Albezo.Base.Exceptions
Imports Albezo.Base.Framework
Imports Albezo.Base.Helpers

Partial Public Class ApiExpense
	Inherits APIEntityBase
	Implements Albezo.Base.BusinessBase.IExpenseBase

#Region "Handcrafted Code"

#Region " Get "

	''' <summary>
	''' Returns the filled XML only when GetById returns 0 and the expense element has children.
	''' Otherwise it returns sXML exactly as passed, so a call with no XML that fails returns an
	''' empty string, not the default structure.
	''' </summary>
	Public Function GetByXML(Optional ByVal sXML As String = "", Optional ByVal sExpenseId As String = "") As String

		Dim objSF As New StackFrame
		Dim objXMLDoc As New Xml.XmlDocument
		Dim objXMLNodeList As Xml.XmlNodeList = Nothing
		' Works on a clone so this call's messages are gathered apart from mCPEx and merged in
		' only once, in the Finally block.
		Dim objAPIGE As ApiException = mCPEx.Clone

		Dim oExpense As New ApiExpense
		Dim strExpenseId As String = String.Empty

		Dim intRetVal As Integer = 0
		' Captured before sXML may be replaced by the default structure, which is why failure
		' paths hand back the caller's original text.
		Dim strXMLDoc As String = sXML

		Try
			objAPIGE.SetSource(objSF)
			objSF = Nothing

			If sXML = String.Empty Then
				sXML = GetXMLStructure()
			End If

			' LoadXml throws on malformed input after cleaning; the Catch below records that, and
			' the input string is returned.
			objXMLDoc.LoadXml(Albezo.CysaLia.COMUtility.CleanXMLString(sXML))

			If sExpenseId = String.Empty Then
				' If the template has no expenseid element, SelectSingleNode returns Nothing and
				' reading InnerXml throws, which ends in the Catch block.
				strExpenseId = objXMLDoc.SelectSingleNode("//expenseid").InnerXml
			Else
				strExpenseId = sExpenseId
				Albezo.CysaLia.COMUtility.IsValidId(strExpenseId, False)
			End If


			' Last fallback: the id already held by this instance. For example, an empty parameter
			' and an empty expenseid element fall through to ExpenseId.
			If strExpenseId.Length = 0 Then
				strExpenseId = ExpenseId
			End If

			' When all three sources are empty, no lookup is made. Warning -7 is recorded and the
			' unfilled input is returned.
			If strExpenseId Is Nothing OrElse strExpenseId.Length = 0 Then
				intRetVal = -7 ' id required
				objAPIGE.SetWarnings(intRetVal, "Invalid or missing parameter: sExpenseId")
			Else
				' The lookup object shares this instance's connection, so it reads through the
				' same mCPCon.
				oExpense.CPConnection = mCPCon
				intRetVal = oExpense.GetById(strExpenseId)

				If intRetVal = (0) Then

					Dim objRoot As Xml.XmlElement = objXMLDoc.DocumentElement
					' Only direct children of the first element named expense anywhere in the
					' document are visited. Elements whose names match no Case keep their template
					' text.
					If objXMLDoc.SelectSingleNode("//expense").HasChildNodes Then
						For Each objXMLNode As Xml.XmlNode In objXMLDoc.SelectSingleNode("//expense").ChildNodes
							' Grandchildren are kept for the reference cases below, which fill an
							' "id" child rather than the element itself.
							If objXMLNode.HasChildNodes Then
								objXMLNodeList = objXMLNode.ChildNodes
							Else
								objXMLNodeList = Nothing
							End If
							Select Case objXMLNode.Name

								' Created values are always written. The updated values below are
								' written only when valid, so the template text stays for an
								' expense that was never updated.
								Case "createdbyid"
									objXMLNode.InnerText = oExpense.CreatedBy.ActionPerson.Id

								Case "createdon"
									objXMLNode.InnerText = oExpense.CreatedBy.ActionDate

								Case "updatedbyid"
									If Albezo.CysaLia.COMUtility.IsValidId(oExpense.UpdatedBy.ActionPerson.Id) Then
										objXMLNode.InnerText = oExpense.UpdatedBy.ActionPerson.Id
									End If

								Case "updatedon"
									' The Date.MinValue test treats an unset update date as
									' absent.
									If IsDate(oExpense.UpdatedBy.ActionDate) AndAlso oExpense.UpdatedBy.ActionDate > Date.MinValue Then
										objXMLNode.InnerText = oExpense.UpdatedBy.ActionDate
									End If

								Case "expenseid"
									If oExpense.ExpenseId <> String.Empty Then
										objXMLNode.InnerText = oExpense.ExpenseId
									End If
								' For each reference element, only a child named "id" (any case)
								' is set, and only when IsValidId accepts the id. Exit For stops
								' after the first such child, so a second id child keeps its
								' template value.
								Case "customer"
									If Not objXMLNodeList Is Nothing AndAlso objXMLNodeList.Count > 0 Then
										For Each c As Xml.XmlNode In objXMLNodeList
											If c.Name.ToLower = "id" Then
												If Albezo.CysaLia.COMUtility.IsValidId(oExpense.Customer.Id, True) Then
													c.InnerText = oExpense.Customer.Id
												End If
												Exit For
											End If
										Next
									End If

								Case "engagement"
									If Not objXMLNodeList Is Nothing AndAlso objXMLNodeList.Count > 0 Then
										For Each c As Xml.XmlNode In objXMLNodeList
											If c.Name.ToLower = "id" Then
												If Albezo.CysaLia.COMUtility.IsValidId(oExpense.Engagement.Id, True) Then
													c.InnerText = oExpense.Engagement.Id
												End If
												Exit For
											End If
										Next
									End If

								Case "project"
									If Not objXMLNodeList Is Nothing AndAlso objXMLNodeList.Count > 0 Then
										For Each c As Xml.XmlNode In objXMLNodeList
											If c.Name.ToLower = "id" Then
												If Albezo.CysaLia.COMUtility.IsValidId(oExpense.Project.Id, True) Then
													c.InnerText = oExpense.Project.Id
												End If
												Exit For
											End If
										Next
									End If

								Case "resource"
									If Not objXMLNodeList Is Nothing AndAlso objXMLNodeList.Count > 0 Then
										For Each c As Xml.XmlNode In objXMLNodeList
											If c.Name.ToLower = "id" Then
												If Albezo.CysaLia.COMUtility.IsValidId(oExpense.Resource.Id, True) Then
													c.InnerText = oExpense.Resource.Id
												End If
												Exit For
											End If
										Next
									End If

								Case "category"
									If Not objXMLNodeList Is Nothing AndAlso objXMLNodeList.Count > 0 Then
										For Each c As Xml.XmlNode In objXMLNodeList
											If c.Name.ToLower = "id" Then
												If Albezo.CysaLia.COMUtility.IsValidId(oExpense.Category.Id, True) Then
													c.InnerText = oExpense.Category.Id
												End If
												Exit For
											End If
										Next
									End If

								' This case and the four that follow have no Exit For, so every
								' child named "id" under the element receives the same value.
								Case "expensetype"
									If Not objXMLNodeList Is Nothing AndAlso objXMLNodeList.Count > 0 Then
										For Each c As Xml.XmlNode In objXMLNodeList
											If c.Name.ToLower = "id" Then
												If Albezo.CysaLia.COMUtility.IsValidId(oExpense.ExpenseType.Id, True) Then
													c.InnerText = oExpense.ExpenseType.Id
												End If
											End If
										Next
									End If

								Case "workcodecategory"
									If Not objXMLNodeList Is Nothing AndAlso objXMLNodeList.Count > 0 Then
										For Each c As Xml.XmlNode In objXMLNodeList
											If c.Name.ToLower = "id" Then
												If Albezo.CysaLia.COMUtility.IsValidId(oExpense.WorkCodeCategory.Id, True) Then
													c.InnerText = oExpense.WorkCodeCategory.Id
												End If
											End If
										Next
									End If

								Case "workcode"
									If Not objXMLNodeList Is Nothing AndAlso objXMLNodeList.Count > 0 Then
										For Each c As Xml.XmlNode In objXMLNodeList
											If c.Name.ToLower = "id" Then
												If Albezo.CysaLia.COMUtility.IsValidId(oExpense.WorkCode.Id, True) Then
													c.InnerText = oExpense.WorkCode.Id
												End If
											End If
										Next
									End If

								Case "worklocationgroup"
									If Not objXMLNodeList Is Nothing AndAlso objXMLNodeList.Count > 0 Then
										For Each c As Xml.XmlNode In objXMLNodeList
											If c.Name.ToLower = "id" Then
												If Albezo.CysaLia.COMUtility.IsValidId(oExpense.WorkLocationGroup.Id, True) Then
													c.InnerText = oExpense.WorkLocationGroup.Id
												End If
											End If
										Next
									End If

								Case "worklocation"
									If Not objXMLNodeList Is Nothing AndAlso objXMLNodeList.Count > 0 Then
										For Each c As Xml.XmlNode In objXMLNodeList
											If c.Name.ToLower = "id" Then
												If Albezo.CysaLia.COMUtility.IsValidId(oExpense.WorkLocation.Id, True) Then
													c.InnerText = oExpense.WorkLocation.Id
												End If
											End If
										Next
									End If

								Case "associatedtask"
									If Not objXMLNodeList Is Nothing AndAlso objXMLNodeList.Count > 0 Then
										For Each c As Xml.XmlNode In objXMLNodeList
											If c.Name.ToLower = "id" Then
												If Albezo.CysaLia.COMUtility.IsValidId(oExpense.AssociatedTask.Id, True) Then
													c.InnerText = oExpense.AssociatedTask.Id
												End If
												Exit For
											End If
										Next
									End If

								Case "fixedfee"
									If Not objXMLNodeList Is Nothing AndAlso objXMLNodeList.Count > 0 Then
										For Each c As Xml.XmlNode In objXMLNodeList
											If c.Name.ToLower = "id" Then
												If Albezo.CysaLia.COMUtility.IsValidId(oExpense.FixedFee.Id, True) Then
													c.InnerText = oExpense.FixedFee.Id
												End If
												Exit For
											End If
										Next
									End If

								Case "recoverabletax"
									If Not objXMLNodeList Is Nothing AndAlso objXMLNodeList.Count > 0 Then
										For Each c As Xml.XmlNode In objXMLNodeList
											If c.Name.ToLower = "id" Then
												If Albezo.CysaLia.COMUtility.IsValidId(oExpense.RecoverableTax.Id, True) Then
													c.InnerText = oExpense.RecoverableTax.Id
												End If
												Exit For
											End If
										Next
									End If

								' Currency is written with no IsValidId check, so whatever
								' Currency.Id holds replaces the template text.
								Case "currency"
									If Not objXMLNodeList Is Nothing AndAlso objXMLNodeList.Count > 0 Then
										For Each c As Xml.XmlNode In objXMLNodeList
											If c.Name.ToLower = "id" Then
												c.InnerText = oExpense.Currency.Id
												Exit For
											End If
										Next
									End If

								' Description and expense date are written only when present. The
								' numeric and flag values after them are always written through
								' Visual Basic's implicit conversion to String, which follows the
								' current culture.
								Case "description"
									If oExpense.Description <> String.Empty Then
										objXMLNode.InnerText = oExpense.Description
									End If
								Case "expensedate"
									If IsDate(oExpense.ExpenseDate) Then
										objXMLNode.InnerText = oExpense.ExpenseDate
									End If
								Case "quantity"
									objXMLNode.InnerText = oExpense.Quantity
								Case "unitprice"
									objXMLNode.InnerText = oExpense.UnitPrice
								Case "exchangerate"
									objXMLNode.InnerText = oExpense.ExchangeRate
								Case "taxamount"
									objXMLNode.InnerText = oExpense.TaxAmount
								Case "billable"
									objXMLNode.InnerText = oExpense.Billable
								Case "editable"
									objXMLNode.InnerText = oExpense.Editable
								Case "submittedforapproval"
									objXMLNode.InnerText = oExpense.SubmittedForApproval
								Case "fedaudit"
									objXMLNode.InnerText = oExpense.FedAudit
								Case "changereason"
									objXMLNode.InnerText = oExpense.ChangeReason
								Case "reimbursableexpense"
									objXMLNode.InnerText = oExpense.ReimbursableExpense
								Case "udf"
									' UDF data is skipped when empty or exactly an empty root.
									' Otherwise the inner XML of the stored document's first udf
									' element replaces the template node's children. If that
									' element is missing, SelectSingleNode returns Nothing and the
									' call throws into the Catch.
									If oExpense.sxmlUDF.Length > 0 AndAlso oExpense.sxmlUDF <> "<root></root>" Then
										Dim udfDoc As New Xml.XmlDocument
										udfDoc.LoadXml(oExpense.sxmlUDF)
										objXMLNode.InnerXml = udfDoc.SelectSingleNode("//udf").InnerXml
										udfDoc = Nothing
									End If

							End Select
						Next
						' This is the only place the result is replaced, so the filled XML is
						' returned only if the whole loop completes.
						strXMLDoc = objXMLDoc.InnerXml
					End If
				Else
					' Ensure that bad = True here, even if the API error = 0, (ie a warning).
					objAPIGE.SetError(intRetVal, "GetByXML: Error retrieving expense data.", True, String.Empty)
				End If
			End If
		Catch excError As Exception
			' Any exception is recorded on the clone. The return value still holds the original
			' input because the assignment above was not reached.
			objAPIGE.CopyError(excError)
		Finally
			' Runs on every path: merge this call's messages into mCPEx, write the logs, then
			' dispose of the clone. Disposing before merging would lose them.
			mCPEx.CopyError(objAPIGE)
			mCPEx.WriteLogs()

			objAPIGE.Dispose()

			objXMLDoc = Nothing

			' ** dispose of handcrafted objects after this line **' 
			oExpense = Nothing
			' ** dispose of handcrafted objects before this line **' 

		End Try

		' The string is either the filled document or the unchanged input, depending on which path
		' above was taken.
		Return strXMLDoc

	End Function

#End Region
#End Region

End Class
