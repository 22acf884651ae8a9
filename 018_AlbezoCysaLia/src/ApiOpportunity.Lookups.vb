Imports System.Xml
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase
Imports Albezo.CommonServices
Imports Albezo.CommonServices.DataAccess
Imports Albezo.Opportunity

Partial Public Class ApiOpportunity
	Inherits APIEntityBase
	Implements IOpportunityBase

#Region " Lookup related functions "

	''' <summary>
	''' Returns either custom field label or value for selected opportunity.
	''' </summary>
	''' <param name="UDFOption">Required. Specifies whether to return label or value of udf struct.</param>
	''' <param name="sOpportunityId">Required. A string value to hold opportunityId.</param>
	''' <returns> CPUDF struct.</returns>
	''' <example>
	''' Load opportunity and get custom field label.
	''' <code>
	''' Dim xmlDoc As New XmlDocument
	''' Dim apiOpportunity As New CysaLia.ApiOpportunity()
	''' xmlDoc.InnerXml = apiOpportunity.GetUDF(CPUDFReturnType.CPUDFReturnType_Label, "123456")
	''' Console.WriteLine("GetUDF LABEL_RETURN = " &amp; xmlDoc.InnerXml)
	''' </code>
	''' </example>
	Public Function GetUDF(Optional ByVal UDFOption As CPUDFReturnType = CPUDFReturnType.CPUDFReturnType_Label, Optional ByVal sOpportunityId As String = "", Optional ByVal actionResourceId As String = "") As String Implements IOpportunityBase.GetUDF
		Dim sXML As String
		Dim sf As StackFrame = New StackFrame
		Dim apiEx As ApiException

		' copy the current exception
		apiEx = mCPEx.Clone()

		' Errors are gathered on a clone of mCPEx and merged back in Finally, so the instance
		' error state is updated whether or not the lookup throws.
		Try
			apiEx.SetSource(sf)
			'release the local variables. 
			sf = Nothing
			_oLookup.CPConnection = mCPCon
			sXML = _oLookup.GetUDF(CPEntity.Opportunity, UDFOption, sOpportunityId, "", actionResourceId)

		Catch ex As Exception
			apiEx.CopyError(ex)
			' A failure yields an empty string, not Nothing, so callers test the length of the
			' result.
			sXML = String.Empty

		Finally
			' copy the exception in but don't write it to the event log. 
			mCPEx.CopyError(apiEx)
			mCPEx.WriteLogs()
			apiEx.Dispose()
		End Try

		Return sXML
	End Function

	''' <summary>
	''' Returns codes for opportunity
	''' </summary>
	''' <param name="sCodeName">Required. A string value to hold code name.</param>
	''' <param name="sSearchString">Optional. A string value to search and filter the result.</param>
	''' <returns>A string value of code options.</returns>
	''' <example>
	''' Get opportunity status code options:
	''' <code>
	''' ' Declare ApiOpportunity variable
	''' Dim apiOpportunity As CysaLia.ApiOpportunity
	''' ' instantiate the code project ApiOpportunity
	''' apiOpportunity = New CysaLia.ApiOpportunity
	''' ' Get code options for opportunity status.
	''' xmlData = apiOpportunity.GetUDFCodeOptions("Status")
	''' Console.WriteLine("List of opportunity status : " + xmlData)
	''' </code>
	''' </example>
	Public Function GetUDFCodeOptions(ByVal sCodeName As String, Optional ByVal sSearchString As String = "") As String
		' Builds code options for sCodeName. If the code has filter fields, the filter XML
		' gets this opportunity's id and name and the current values of matching fields from
		' mCPVars before the options are fetched. If anything throws, the result is an empty
		' string.
		Dim apiEx As ApiException = mCPEx.Clone
		apiEx.SetSource(New StackFrame)
		Dim sUDF As String
		Dim oUDF As ApiUDF = Nothing
		Dim lCustomer As ApiLookup = Nothing
		sUDF = String.Empty
		Try



			apiEx.SetLogs(CPLogLevelType.Debug, sCodeName, "codeName:")
			apiEx.SetLogs(CPLogLevelType.Debug, sSearchString, "searchString:")
			' validation as a safeguard in case the id is not stopped
			' before from form. 
			If (Trim(OpportunityId).Length = 0) Then
				' A whitespace-only id becomes empty, so it skips the IsValidId check below
				' rather than failing it.
				OpportunityId = ""
			End If


			If (OpportunityId.Length > 0) And Not COMUtility.IsValidId(OpportunityId) Then
				apiEx.SetError(CPBaseErrors.CP_E_NOT_AUTHORIZED, "Incorrect or invalid OpportunityId specified.")
			End If

			If OpportunityId = _NULLGUID Then
				apiEx.SetError(CPBaseErrors.CP_E_FOR_OBJECT_STATE, "You must load Opportunity before this function can been called.")
			End If


			oUDF = New ApiUDF
			oUDF.Entity = CPEntity.Opportunity
			oUDF.EntityId = OpportunityId
			oUDF.AdditionalId = OpportunityId
			oUDF.CPConnection = mCPCon
			' Len treats Nothing as zero, so the cached sxmlUDF is handed on only when it
			' holds text; otherwise the property is left unset.
			If Len(sxmlUDF) > 0 Then
				oUDF.sxmlUDF = sxmlUDF
			End If

			sUDF = oUDF.GetFilterFields(sCodeName)

			' This is an exact text comparison. Any other result, including an empty string,
			' goes to LoadXml, which throws on empty input, and the method then returns an
			' empty string.
			If sUDF = "<root/>" Then
				' there are no udf we can use this one directly. 
				sUDF = oUDF.GetCodeOptions(sCodeName, String.Empty, sSearchString, "")
			Else

				Dim xmlDoc As Xml.XmlDocument
				xmlDoc = New Xml.XmlDocument

				xmlDoc.LoadXml(sUDF)


				Dim oNode As XmlNode
				Dim oNodeList As XmlNodeList
				' The entity id and name are overwritten with the loaded opportunity's, so the
				' filter reflects this record whatever the template held.
				oNode = xmlDoc.SelectSingleNode("root/entity/id")

				If Not oNode Is Nothing Then
					oNode.InnerText = OpportunityId
				End If

				oNode = xmlDoc.SelectSingleNode("root/entity/name")

				If Not oNode Is Nothing Then
					oNode.InnerText = Name
				End If

				oNodeList = xmlDoc.SelectNodes("root/entity/field")


				If (oNodeList IsNot Nothing) AndAlso (oNodeList.Count > 0) Then
					' set the value for the node name existed in the filter fields. 
					Dim i As Integer
					Dim dictEntry As DictionaryEntry
					Dim oState As CPStructure
					Dim lookupGUID As String
					Dim filterFieldValue As String
					Dim sColumnName As String

					lCustomer = New ApiLookup
					lCustomer.CPConnection = mCPCon
					For i = 0 To oNodeList.Count - 1
						lookupGUID = String.Empty
						filterFieldValue = String.Empty
						' Only field nodes with exactly six children are filled. The first
						' child names the metadata column, the second receives the lookup id
						' and the third the display value.
						If oNodeList(i).HasChildNodes AndAlso oNodeList(i).ChildNodes.Count = 6 Then
							sColumnName = oNodeList(i).FirstChild.InnerText
							If Len(sColumnName) > 0 Then
								' The first state whose cpMetadataColumn matches wins. A
								' Guid-typed value that is not a valid id ends the search with
								' lookupGUID still empty, so that field keeps its template
								' values.
								For Each dictEntry In mCPVars
									oState = dictEntry.Value

									If (oState.cpMetadataColumn = sColumnName) Then
										If oState.cpDataType = DbType.Guid Then
											If COMUtility.IsValidId(oState.cpValue) Then
												' The value goes through String2Guid so that Guid
												' values reach the XML in one consistent text form,
												' whatever format cpValue held.
												lookupGUID = COMUtility.String2Guid(oState.cpValue).ToString
											Else
												Exit For
											End If
										Else
											lookupGUID = oState.cpValue.ToString
										End If
										Exit For
									End If
								Next

								If Len(lookupGUID) > 0 Then
									oNodeList(i).ChildNodes(1).InnerText = lookupGUID
									filterFieldValue = lCustomer.LookupFilterFieldsValue(CPEntity.Opportunity, sColumnName, lookupGUID)

									' A blank lookup result leaves the third child as it was
									' rather than clearing it.
									If Len(filterFieldValue) > 0 Then
										oNodeList(i).ChildNodes(2).InnerText = filterFieldValue
									End If
								End If

							End If
						End If
					Next

					lCustomer.Dispose()
					lCustomer = Nothing

				End If

				sUDF = xmlDoc.InnerXml
				If Len(sUDF) > 0 Then
					' The filled filter XML is passed as the filter argument; the unfiltered
					' branch passes String.Empty instead.
					sUDF = oUDF.GetCodeOptions(sCodeName, sUDF, sSearchString, "")
				End If

			End If

			oUDF.Dispose()
			oUDF = Nothing

		Catch ex As Exception
			sUDF = String.Empty
			apiEx.CopyError(ex)
			If lCustomer IsNot Nothing Then lCustomer.Dispose()
			If oUDF IsNot Nothing Then oUDF.Dispose()
		Finally
			mCPEx = apiEx
			apiEx.WriteLogs()
			apiEx.Dispose()
		End Try
		Return sUDF


	End Function
#End Region ' UDF and lookup datasets.

#Region "Opportunity Services related functions"

	Public Sub SaveOppFixedFee(ByVal oOppFixedFee As ApiOppFixedFee)
		OppFixedFees.Add(oOppFixedFee)
	End Sub

	Public Sub SaveOppExpense(ByVal oOppExpense As ApiOppExpense)
		OppExpenses.Add(oOppExpense)
	End Sub

	Public Sub SaveOppProduct(ByVal oOppProduct As ApiOppProduct)
		OppProducts.Add(oOppProduct)
	End Sub

	''' <summary>
	''' Adds a service line to OppServices. Exceptions are caught and recorded on the error
	''' object rather than thrown to the caller.
	''' </summary>
	Public Sub SaveOppService(ByVal oOppService As ApiOppService)
		Dim apiEx As ApiException = mCPEx.Clone
		apiEx.SetSource(New StackFrame)

		Try
			apiEx.SetLogs(CPLogLevelType.Debug, "oOppService:", "")
			If oOppService Is Nothing Then
				apiEx.SetError(CPBaseErrors.CP_E_ARGUMENT, "oOppService must not be null.")
			End If
			OppServices.Add(oOppService)

		Catch ex As Exception
			apiEx.CopyError(ex)

		Finally
			mCPEx = apiEx
			apiEx.WriteLogs()
			apiEx.Dispose()
		End Try
	End Sub

	''' <summary>
	''' Saves custom fields for the loaded opportunity. Returns the result of interSaveUDF, or
	''' -1 if the connection check or the save throws, with the error detail copied into mCPEx.
	''' </summary>
	Public Function SaveUDF(Optional ByVal sUDF As String = "") As Integer
		Dim apiEx As ApiException = mCPEx.Clone
		apiEx.SetSource(New StackFrame)
		Dim iResult As Integer

		Try
			apiEx.SetLogs(CPLogLevelType.Debug, sUDF, "[sUDF]:")
			apiEx.SetLogs(CPLogLevelType.Debug, OpportunityId, "[EntityId]:")
			ValidateConnection()

			iResult = interSaveUDF(sUDF, True)

		Catch ex As Exception
			apiEx.CopyError(ex, False)
			iResult = -1

		Finally
			mCPEx.CopyError(apiEx)
			apiEx.WriteLogs()
			' Release the local variables. 
			apiEx = Nothing
		End Try

		Return iResult

	End Function

#End Region

#Region "Opportunity related lookup datasets"

	''' <summary>
	''' Like the other list functions in this region, this returns Nothing on any failure and
	''' copies the error into mCPEx, so callers must test for Nothing before reading tables.
	''' </summary>
	Public Function GetSalesReps(Optional ByVal sCustomerId As String = "", Optional ByVal sBillingOfficeId As String = "", Optional ByVal sSearchString As String = "") As DataSet
		Dim dsQuery As DataSet
		Dim apiEx As ApiException = mCPEx.Clone

		apiEx.SetSource(New StackFrame)
		apiEx.SetLogs(CPLogLevelType.ApiProcess, "Get sales representative list.", "[GetSalesReps]")

		Try
			apiEx.SetLogs(CPLogLevelType.Debug, sCustomerId, "[sCustomerId]")
			apiEx.SetLogs(CPLogLevelType.Debug, sBillingOfficeId, "sBillingOfficeId:")
			apiEx.SetLogs(CPLogLevelType.Debug, sSearchString, "sSearchString:")
			' before we get the results we require make sure the
			' database connection is valid.
			ValidateConnection()

			dsQuery = Albezo.Opportunity.OpportunityHelper.GetSalesRepList(COMUtility.GetGUID(_NULLGUID), sCustomerId, sBillingOfficeId, sSearchString, mCPCon.ServerSettings.ProviderString, mCPCon.ConnectionString)

		Catch ex As Exception
			dsQuery = Nothing
			apiEx.CopyError(ex)

		Finally
			mCPEx.CopyError(apiEx)
			apiEx.WriteLogs()
			' Release the local variables. 
			apiEx = Nothing
		End Try

		GetSalesReps = dsQuery

	End Function

	''' <summary>
	''' Gets current opportunities.
	''' </summary>
	''' <param name="sSearchString">Optional. A string value to search and filter the result.</param>
	''' <returns>A dataset containing opportunities.</returns>
	''' <example>
	''' <code>
	''' Dim dsData As DataSet  
	''' Dim sRequestingOpportunityId As String
	''' ' Declare ApiOpportunity variable
	''' Dim apiOpportunity As CysaLia.ApiOpportunity
	''' ' instantiate the code project ApiOpportunity
	''' apiOpportunity = New CysaLia.ApiOpportunity
	''' ' get current opportunities.
	''' dsData = apiOpportunity.GetRequests()
	''' if dsData IsNot Nothing Then
	'''     Console.WriteLine("Get returned value success.")
	'''     Console.WriteLine("sRequestingOpportunityId: " + sRequestingOpportunityId)
	'''     Console.WriteLine("First record: ")
	'''     Console.WriteLine("   RequestingOpportunityId " + dsData.Tables(0).Rows(0)("RequestingOpportunityId").ToString())
	'''     Console.WriteLine("   CPReference " + dsData.Tables(0).Rows(0)("CPReference").ToString())
	'''     Console.WriteLine("   OppReference " + dsData.Tables(0).Rows(0)("OppReference").ToString())
	'''     Console.WriteLine("   Title " + dsData.Tables(0).Rows(0)("Title").ToString())
	'''     Console.WriteLine("   DepartmentId " + dsData.Tables(0).Rows(0)("DepartmentId").ToString())
	''' Else
	'''         Console.WriteLine("Get failed.")
	'''End If
	''' </code>
	''' </example>
	Public Function GetRequests(Optional ByVal sSearchString As String = "") As DataSet
		Dim dsQuery As DataSet
		' This is never assigned, so the helper always receives an empty string here.
		Dim sRequestingOpportunityId As String = String.Empty
		Dim apiEx As ApiException = mCPEx.Clone
		apiEx.SetSource(New StackFrame)
		apiEx.SetLogs(CPLogLevelType.ApiProcess, "Get request list.", "[GetRequests]")

		Try
			apiEx.SetLogs(CPLogLevelType.Debug, sSearchString, "sSearchString:")
			' before we get the results we require make sure the
			' database connection is valid.
			ValidateConnection()

			dsQuery = Albezo.Opportunity.OpportunityHelper.GetRequestsList(sRequestingOpportunityId, sSearchString, mCPCon.ServerSettings.ProviderString, mCPCon.ConnectionString)

		Catch ex As Exception
			dsQuery = Nothing
			apiEx.CopyError(ex)

		Finally
			mCPEx.CopyError(apiEx)
			apiEx.WriteLogs()
			apiEx = Nothing
		End Try

		GetRequests = dsQuery

	End Function

	Public Function GetOpportunityTypes(ByVal sGlobalWorkgroupId As String, ByVal sWorkgroupId As String) As DataSet
		Dim sGlobalWorkgroupName As String = String.Empty
		Dim dsQuery As DataSet
		Dim apiEx As ApiException = mCPEx.Clone

		apiEx.SetSource(New StackFrame)
		apiEx.SetLogs(CPLogLevelType.ApiProcess, "Get opportunity type list.", "[GetOpportunityTypes]")

		Try

			apiEx.SetLogs(CPLogLevelType.Debug, sGlobalWorkgroupId, "[sGlobalWorkgroupId]")
			apiEx.SetLogs(CPLogLevelType.Debug, sWorkgroupId, "sWorkgroupId:")

			' before we get the results we require make sure the
			' database connection is valid.
			ValidateConnection()

			dsQuery = Albezo.Opportunity.OpportunityHelper.GetOpportunityTypeList(COMUtility.GetGUID(sGlobalWorkgroupId), COMUtility.GetGUID(sWorkgroupId), mCPCon.ServerSettings.ProviderString, mCPCon.ConnectionString)

		Catch ex As Exception
			dsQuery = Nothing
			apiEx.CopyError(ex)

		Finally
			mCPEx.CopyError(apiEx)
			apiEx.WriteLogs()
			' Release the local variables. 
			apiEx = Nothing
		End Try

		GetOpportunityTypes = dsQuery

	End Function

	Public Function GetOppPriorities() As DataSet
		Dim sGlobalWorkgroupName As String = String.Empty
		Dim dsQuery As DataSet
		Dim apiEx As ApiException = mCPEx.Clone

		apiEx.SetSource(New StackFrame)
		apiEx.SetLogs(CPLogLevelType.ApiProcess, "Get opportunity priority list.", "[GetOppPriorities]")

		Try
			' before we get the results we require make sure the
			' database connection is valid.
			ValidateConnection()

			dsQuery = Albezo.Opportunity.OpportunityHelper.GetOppReqPriorityList(mCPCon.ServerSettings.ProviderString, mCPCon.ConnectionString)

		Catch ex As Exception
			dsQuery = Nothing
			apiEx.CopyError(ex)

		Finally
			mCPEx.CopyError(apiEx)
			apiEx.WriteLogs()
			' Release the local variables. 
			apiEx = Nothing
		End Try

		GetOppPriorities = dsQuery

	End Function

	''' <summary>
	''' The current user's id from the connection is passed as the first filter, ahead of the
	''' caller's arguments.
	''' </summary>
	Public Function GetBillingOffices(Optional ByVal sSalesRepId As String = "", Optional ByVal sCurrencyId As String = "", Optional ByVal sSearchString As String = "") As DataSet
		Dim sGlobalWorkgroupName As String = String.Empty
		Dim dsQuery As DataSet
		Dim apiEx As ApiException = mCPEx.Clone

		apiEx.SetSource(New StackFrame)
		apiEx.SetLogs(CPLogLevelType.ApiProcess, "Get billing office list.", "[GetBillingOffices]")

		Try
			' before we get the results we require make sure the
			' database connection is valid.
			apiEx.SetLogs(CPLogLevelType.Debug, sSalesRepId, "[sSalesRepId]")
			apiEx.SetLogs(CPLogLevelType.Debug, sCurrencyId, "sCurrencyId:")
			apiEx.SetLogs(CPLogLevelType.Debug, sSearchString, "sSearchString:")

			ValidateConnection()

			dsQuery = Albezo.Opportunity.OpportunityHelper.GetBillingOfficeList(COMUtility.String2Guid(mCPCon.AlbezoUserId), sSalesRepId, sCurrencyId, sSearchString, mCPCon.ServerSettings.ProviderString, mCPCon.ConnectionString)
			' The third column is dropped only when at least one row came back, so an empty
			' result keeps the helper's full column set. Do not rely on the column count when
			' there are no rows.
			If dsQuery IsNot Nothing AndAlso dsQuery.Tables.Count > 0 AndAlso dsQuery.Tables(0).Rows.Count > 0 Then
				dsQuery.Tables(0).Columns.RemoveAt(2)
			End If

		Catch ex As Exception
			dsQuery = Nothing
			apiEx.CopyError(ex)

		Finally
			mCPEx.CopyError(apiEx)
			apiEx.WriteLogs()
			' Release the local variables. 
			apiEx = Nothing
		End Try

		GetBillingOffices = dsQuery

	End Function

	Public Function GetBillingTypes(Optional ByVal sBillingOfficeId As String = "") As DataSet
		Dim dsQuery As DataSet
		Dim apiEx As ApiException = mCPEx.Clone

		apiEx.SetSource(New StackFrame)
		apiEx.SetLogs(CPLogLevelType.ApiProcess, "Get billing type list.", "[GetBillingTypes]")

		Try
			' before we get the results we require make sure the
			' database connection is valid.
			apiEx.SetLogs(CPLogLevelType.Debug, sBillingOfficeId, "[sBillingOfficeId]")

			ValidateConnection()

			dsQuery = Albezo.Opportunity.OpportunityHelper.GetBillingTypeList(COMUtility.GetGUID(sBillingOfficeId), mCPCon.ServerSettings.ProviderString, mCPCon.ConnectionString)

		Catch ex As Exception
			dsQuery = Nothing
			apiEx.CopyError(ex)

		Finally
			mCPEx.CopyError(apiEx)
			apiEx.WriteLogs()
			' Release the local variables. 
			apiEx = Nothing
		End Try

		GetBillingTypes = dsQuery

	End Function

	''' <summary>
	''' Returns a dataset of Billing offices with enabled FP.
	''' </summary>
	''' <param name="sSearchString">Optional. A string value to store search string.</param>
	''' <returns>A dataset of Billing offices.</returns>
	''' <example>
	''' This example returns the list of Billing offices.
	''' <code>
	''' Dim dsResults As DataSet = Nothing
	''' 
	''' ' Declare ApiOpportunity
	''' Dim apiOpportunity As New CysaLia.ApiOpportunity()
	''' 
	''' ' Get fiscal period billing offices of ApiOpportunity.
	''' dsResults = apiOpportunity.GetFPBillingOffices("")
	''' If dsResults IsNot Nothing Then
	'''     Console.WriteLine("Get returned value success.")
	'''     Console.WriteLine("First record: ")
	'''     Console.WriteLine("   Id " + dsResults.Tables(0).Rows(0)("Id").ToString())
	'''     Console.WriteLine("   Name " + dsResults.Tables(0).Rows(0)("Name").ToString())
	''' Else
	'''         Console.WriteLine("Get failed.")
	'''End If
	''' </code>
	''' </example>
	Public Function GetFPBillingOffices(Optional ByVal sSearchString As String = "") As DataSet
		Dim dsQuery As DataSet
		Dim apiEx As ApiException = mCPEx.Clone

		apiEx.SetSource(New StackFrame)
		apiEx.SetLogs(CPLogLevelType.ApiProcess, "Get fiscal period billing office list.", "[GetFPBillingOffices]")

		Try
			' before we get the results we require make sure the
			' database connection is valid.
			apiEx.SetLogs(CPLogLevelType.Debug, sSearchString, "sSearchString:")

			ValidateConnection()

			dsQuery = Albezo.Opportunity.OpportunityHelper.GetFPBillingOfficeList(sSearchString, mCPCon.ServerSettings.ProviderString, mCPCon.ConnectionString)

		Catch ex As Exception
			dsQuery = Nothing
			apiEx.CopyError(ex)

		Finally
			mCPEx.CopyError(apiEx)
			apiEx.WriteLogs()
			' Release the local variables. 
			apiEx = Nothing
		End Try

		GetFPBillingOffices = dsQuery

	End Function

	Public Function GetOpportunityStatus() As DataSet
		Dim dsQuery As DataSet
		Dim apiEx As ApiException = mCPEx.Clone

		apiEx.SetSource(New StackFrame)
		apiEx.SetLogs(CPLogLevelType.ApiProcess, "Get opportunity status list.", "[GetOpportunityStatus]")

		Try
			' before we get the results we require make sure the
			' database connection is valid.
			ValidateConnection()

			dsQuery = Albezo.Opportunity.OpportunityHelper.GetOpportunityStatusList(mCPCon.ServerSettings.ProviderString, mCPCon.ConnectionString)
			' The same rule applies as in GetBillingOffices: the third column is removed only
			' when the first table has rows.
			If dsQuery IsNot Nothing AndAlso dsQuery.Tables.Count > 0 AndAlso dsQuery.Tables(0).Rows.Count > 0 Then
				dsQuery.Tables(0).Columns.RemoveAt(2)
			End If

		Catch ex As Exception
			dsQuery = Nothing
			apiEx.CopyError(ex)

		Finally
			mCPEx.CopyError(apiEx)
			apiEx.WriteLogs()
			' Release the local variables. 
			apiEx = Nothing
		End Try

		GetOpportunityStatus = dsQuery

	End Function

	Public Function GetOpportunityCurrencies() As DataSet
		Dim dsQuery As DataSet
		Dim apiEx As ApiException = mCPEx.Clone

		apiEx.SetSource(New StackFrame)
		apiEx.SetLogs(CPLogLevelType.ApiProcess, "Get opportunity currency list.", "[GetOpportunityCurrencies]")

		Try
			' before we get the results we require make sure the
			' database connection is valid.
			ValidateConnection()

			dsQuery = Albezo.Opportunity.OpportunityHelper.GetOpportunityCurrencyList(mCPCon.ServerSettings.ProviderString, mCPCon.ConnectionString)

		Catch ex As Exception
			dsQuery = Nothing
			apiEx.CopyError(ex)

		Finally
			mCPEx.CopyError(apiEx)
			apiEx.WriteLogs()
			' Release the local variables. 
			apiEx = Nothing
		End Try

		GetOpportunityCurrencies = dsQuery

	End Function

	Public Function GetSources() As DataSet
		Dim sGlobalWorkgroupName As String = String.Empty
		Dim dsQuery As DataSet
		Dim apiEx As ApiException = mCPEx.Clone

		apiEx.SetSource(New StackFrame)
		apiEx.SetLogs(CPLogLevelType.ApiProcess, "Get sources list.", "[GetSources]")

		Try
			' before we get the results we require make sure the
			' database connection is valid.
			ValidateConnection()

			dsQuery = Albezo.Opportunity.OpportunityHelper.GetSourcesList(COMUtility.GetGUID(_NULLGUID), sGlobalWorkgroupName, mCPCon.ServerSettings.ProviderString, mCPCon.ConnectionString)

		Catch ex As Exception
			dsQuery = Nothing
			apiEx.CopyError(ex)

		Finally
			mCPEx.CopyError(apiEx)
			apiEx.WriteLogs()
			' Release the local variables. 
			apiEx = Nothing
		End Try

		GetSources = dsQuery

	End Function

	Public Function GetContacts(ByVal sCustomerId As String, Optional ByVal sResourceId As String = "") As DataSet
		Dim sGlobalWorkgroupName As String = String.Empty
		Dim dsQuery As DataSet
		Dim apiEx As ApiException = mCPEx.Clone

		apiEx.SetSource(New StackFrame)
		apiEx.SetLogs(CPLogLevelType.ApiProcess, "Get contact list.", "[GetContacts]")

		Try
			apiEx.SetLogs(CPLogLevelType.Debug, sCustomerId, "[sCustomerId]")
			apiEx.SetLogs(CPLogLevelType.Debug, sResourceId, "sResourceId:")
			' before we get the results we require make sure the
			' database connection is valid.
			ValidateConnection()

			' Len treats Nothing as empty, so a missing resource id falls back to the current
			' user.
			If Len(sResourceId) = 0 Then
				sResourceId = mCPCon.AlbezoUserId
			End If

			dsQuery = Albezo.Opportunity.OpportunityHelper.GetContactsList(COMUtility.String2Guid(sResourceId), COMUtility.GetGUID(sCustomerId), mCPCon.ServerSettings.ProviderString, mCPCon.ConnectionString)

			If dsQuery IsNot Nothing AndAlso dsQuery.Tables.Count > 0 AndAlso dsQuery.Tables(0).Rows.Count > 0 Then

				' This removes the third column and then the second. Working downward keeps
				' index 1 pointing at the original second column. Example: columns A, B, C, D
				' become A, D.
				For i As Integer = 2 To 1 Step -1
					dsQuery.Tables(0).Columns.RemoveAt(i)
				Next
			End If
		Catch ex As Exception
			dsQuery = Nothing
			apiEx.CopyError(ex)

		Finally
			mCPEx.CopyError(apiEx)
			apiEx.WriteLogs()
			' Release the local variables. 
			apiEx = Nothing
		End Try

		GetContacts = dsQuery

	End Function

	Public Function GetSalesTeams(Optional ByVal sResourceId As String = "") As DataSet
		Dim dsQuery As DataSet
		Dim apiEx As ApiException = mCPEx.Clone

		apiEx.SetSource(New StackFrame)
		apiEx.SetLogs(CPLogLevelType.ApiProcess, "Get sales team list.", "[GetSalesTeams]")

		Try
			apiEx.SetLogs(CPLogLevelType.Debug, sResourceId, "[sResourceId]")
			' before we get the results we require make sure the
			' database connection is valid.
			ValidateConnection()

			' As in GetContacts, an empty or missing resource id falls back to the current
			' user.
			If Len(sResourceId) = 0 Then
				sResourceId = mCPCon.AlbezoUserId
			End If

			dsQuery = Albezo.Opportunity.OpportunityHelper.GetPreferredResourceList(COMUtility.String2Guid(sResourceId), "", mCPCon.ServerSettings.ProviderString, mCPCon.ConnectionString, "")

			' Update dataset to retrieve required list of sales team resources.
			If dsQuery IsNot Nothing AndAlso dsQuery.Tables.Count > 0 AndAlso dsQuery.Tables(0).Rows.Count > 0 Then
				' Renames the second column to Name and drops every column from index 2 up,
				' working from the end so indices stay valid. Example: five columns leave only
				' the first and the renamed second. As above, this happens only when rows
				' exist.
				dsQuery.Tables(0).Columns(1).ColumnName = "Name"
				For i As Integer = dsQuery.Tables(0).Columns.Count() - 1 To 2 Step -1
					dsQuery.Tables(0).Columns.RemoveAt(i)
				Next
			End If

		Catch ex As Exception
			dsQuery = Nothing
			apiEx.CopyError(ex)

		Finally
			mCPEx.CopyError(apiEx)
			apiEx.WriteLogs()
			' Release the local variables. 
			apiEx = Nothing
		End Try

		GetSalesTeams = dsQuery

	End Function

	Public Function GetCompetitors() As DataSet
		Dim dsQuery As DataSet
		Dim sSQL As String
		Dim oLookup As ApiLookup
		Dim apiEx As ApiException = mCPEx.Clone

		apiEx.SetSource(New StackFrame)
		apiEx.SetLogs(CPLogLevelType.ApiProcess, "Get competitor list.", "[GetCompetitors]")

		Try
			' before we get the results we require make sure the
			' database connection is valid.
			ValidateConnection()

			' Only undeleted competitors linked to an undeleted category are listed, and the
			' category's ITD flag must match the company profile.
			sSQL = "SELECT c.CompetitorId, C.Name Name   FROM Competitors c WITH (NOLOCK)       INNER JOIN CompetitorCategoryLink ccl WITH (NOLOCK) ON c.CompetitorId = ccl.CompetitorId " & vbTab & vbTab &
				" INNER JOIN CompetitorCategory cc WITH (NOLOCK) ON ccl.CategoryId = cc.CategoryId   WHERE c.Deleted = CAST(0 AS BIT) AND cc.Deleted = CAST(0 AS BIT) "
			' ISNULL maps a null ITD to 0, so categories with no flag are listed only when the
			' profile is not ITD.
			If mCPCon.ServerSettings.CompanyProfile = CPProfileType.ITD Then
				sSQL &= " AND ISNULL(CC.ITD,0) = 1 "
			Else
				sSQL &= " AND ISNULL(CC.ITD,0) = 0 "
			End If
			' CompetitorId breaks ties between equal names so the order is stable.
			sSQL &= " ORDER BY C.Name, C.CompetitorId"

			oLookup = New ApiLookup
			oLookup.CPConnection = mCPCon
			dsQuery = oLookup.executeDataSet(sSQL, Nothing, CommandType.Text)
			' ApiLookup reports query errors through CPException rather than by throwing.
			' Whenever HasError is set, the result is discarded and the error copied.
			If oLookup.CPException.HasError() Then
				apiEx.CopyError(oLookup.CPException, False)
				dsQuery = Nothing
			End If

		Catch ex As Exception
			dsQuery = Nothing
			apiEx.CopyError(ex)

		Finally
			mCPEx.CopyError(apiEx)
			apiEx.WriteLogs()
			' Release the local variables. 
			apiEx = Nothing
			oLookup = Nothing
		End Try

		GetCompetitors = dsQuery

	End Function

	Public Function GetCostCenters(Optional ByVal sSearchString As String = "") As DataSet
		Dim dsQuery As DataSet
		Dim sSQL As String
		Dim oLookup As ApiLookup
		Dim oParams As ArrayList = New ArrayList
		Dim apiEx As ApiException = mCPEx.Clone

		apiEx.SetSource(New StackFrame)
		apiEx.SetLogs(CPLogLevelType.ApiProcess, "Get opportunity cost center list.", "[GetCostCenters]")

		Try
			apiEx.SetLogs(CPLogLevelType.Debug, sSearchString, "[sSearchString]")
			' before we get the results we require make sure the
			' database connection is valid.
			ValidateConnection()

			sSQL = "SELECT CostCenter, Name  FROM CostCenters WITH (NOLOCK)  WHERE Deleted = CAST(0 AS BIT) "
			' A null sSearchString throws here; the Catch then returns Nothing with the error
			' recorded.
			If sSearchString.Length > 0 Then
				' This is a prefix match bound as a parameter. With ESCAPE '|', a '|' in the
				' search text makes the following % or _ literal; without it, they act as
				' wildcards.
				sSQL &= " And UPPER(Name) LIKE @filter + '%' ESCAPE '|'"
				oParams.Add(New CPDBParameter("@filter", DbType.String, sSearchString))
			End If
			sSQL &= " ORDER BY Name"

			oLookup = New ApiLookup
			oLookup.CPConnection = mCPCon
			dsQuery = oLookup.executeDataSet(sSQL, oParams, CommandType.Text)
			If oLookup.CPException.HasError() Then
				apiEx.CopyError(oLookup.CPException, False)
				dsQuery = Nothing
			End If

		Catch ex As Exception
			dsQuery = Nothing
			apiEx.CopyError(ex)

		Finally
			mCPEx.CopyError(apiEx)
			apiEx.WriteLogs()
			' Release the local variables. 
			apiEx = Nothing
			oLookup = Nothing
			oParams = Nothing
		End Try

		GetCostCenters = dsQuery

	End Function

	Public Function GetOppProducts(Optional ByVal sSearchString As String = "") As DataSet
		Dim dsQuery As DataSet
		Dim sSQL As String
		Dim oLookup As ApiLookup
		Dim oParams As ArrayList = New ArrayList
		Dim apiEx As ApiException = mCPEx.Clone

		apiEx.SetSource(New StackFrame)
		apiEx.SetLogs(CPLogLevelType.ApiProcess, "Get opportunity product list.", "[GetOppProducts]")

		Try
			apiEx.SetLogs(CPLogLevelType.Debug, sSearchString, "sSearchString:")
			' before we get the results we require make sure the
			' database connection is valid.
			ValidateConnection()

			' A product is listed only if today lies within its open and close dates, both
			' inclusive at day granularity; a null date means no bound on that side. Example:
			' a close date of today gives a DATEDIFF of 0 and the product is kept, while
			' yesterday gives -1 and it is dropped. It must also be undeleted and have
			' ShowOnOpp set.
			sSQL = " SELECT" & vbTab & "ProductId, ProductName  FROM" & vbTab & "Product WITH (NOLOCK)  WHERE" & vbTab & "(     (ProductOpenDate IS NULL AND ProductCloseDate IS NULL) " &
				" OR (ProductOpenDate IS NULL AND DATEDIFF(DAY, GETDATE(), ProductCloseDate) >= 0 ) " &
				" OR (ProductCloseDate IS NULL AND DATEDIFF(DAY, GETDATE(), ProductOpenDate) <= 0 ) " &
				" OR (" & vbTab & " ProductOpenDate Is Not NULL And ProductCloseDate Is Not NULL " &
				" AND DATEDIFF(DAY, GETDATE(), ProductOpenDate) <= 0 AND DATEDIFF(DAY, GETDATE(), ProductCloseDate) >= 0 " &
				" )  )  AND Deleted = CAST(0 AS BIT) And ShowOnOpp = CAST(1 AS BIT) "
			' As in GetCostCenters, a null search string throws and the method returns
			' Nothing. Otherwise this is a parameterised prefix match where '|' escapes
			' wildcards.
			If sSearchString.Length > 0 Then
				sSQL &= " AND UPPER(ProductName) LIKE @filter + '%' ESCAPE '|'"
				oParams.Add(New CPDBParameter("@filter", DbType.String, sSearchString))
			End If
			sSQL &= " ORDER BY ProductName"

			oLookup = New ApiLookup
			oLookup.CPConnection = mCPCon
			dsQuery = oLookup.executeDataSet(sSQL, oParams, CommandType.Text)
			If oLookup.CPException.HasError() Then
				apiEx.CopyError(oLookup.CPException, False)
				dsQuery = Nothing
			End If

		Catch ex As Exception
			dsQuery = Nothing
			apiEx.CopyError(ex)

		Finally
			mCPEx.CopyError(apiEx)
			apiEx.WriteLogs()
			' Release the local variables. 
			apiEx = Nothing
			oLookup = Nothing
			oParams = Nothing
		End Try

		GetOppProducts = dsQuery

	End Function

#End Region

End Class
