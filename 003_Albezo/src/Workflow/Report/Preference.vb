Imports System.Text
Imports System.Web
Imports System.Xml
Imports Albezo.Core
Imports Albezo.CommonServices
Imports Albezo.CommonServices.Data
Imports Albezo.CommonServices.Data.Serialization
Imports Albezo.CommonServices.Utility
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices.Integration
Imports Albezo.CommonServices.IdTranslation
Imports System.Configuration

Namespace Workflow.Report
	''' <summary>
	''' Reads and saves one resource's workflow delegation settings in the workflowProcessDelegation
	''' table. The constructor first reads the request's language and the configured company profile
	''' into fields, and the read query uses them to localize entity names. Each public method
	''' checks its arguments and passes the work to a private WF method, which builds SQL, binds
	''' positional parameters and runs it through DBAccess. Reading returns a copy of the loaded
	''' data set. Saving parses posted XML into inserts and updates, which are committed together at
	''' the end.
	''' </summary>
	Public Class Preference
		Private oGlobal As New Globalization
		''' <summary>
		''' Starts as "0" and becomes "1" only when the CompanyProfile setting is ITD; it is passed
		''' as the third argument of F_GetStringLookUp.
		''' </summary>
		Private sITD As String = "0"
		Private sLangId As String = String.Empty
		Private sCodeId As String = String.Empty

		Public Sub New()
			' Reads HttpContext.Current, so an instance can only be built while a web request is
			' being handled.
			InitializePageContents()
		End Sub

		''' <summary>
		''' Get delegation list for a resource based on the security token.
		''' </summary>
		''' <param name="oToken">A security token.</param>
		''' <param name="strResourceId">The ID of the resource to get delegation for.</param>
		''' <returns>A data set containing delegation list.</returns>
		''' <remarks></remarks>
		Public Function GetDelegationListForRes(ByVal oToken As SecurityToken, ByVal strResourceId As String) As DataSet
			' Only the resource id is checked here, and the token is not passed on to the query.
			If strResourceId Is Nothing Then Throw New ArgumentException
			Try
				Return WFGetDelegationListForRes(strResourceId)
			Catch ex As Exception
				Throw ex
			End Try
		End Function

		''' <summary>
		''' Save delegation.
		''' </summary>
		''' <param name="oToken">A security token.</param>
		''' <param name="sResourceId">The ID of the resource to save delegation for.</param>
		''' <param name="sXml">The XML containing the data.</param>
		''' <remarks></remarks>
		Public Sub SaveDelegation(ByVal oToken As SecurityToken, ByVal sResourceId As String, ByVal sXml As String)
			If oToken Is Nothing Or sResourceId Is Nothing Or sXml Is Nothing Then
				Throw New ArgumentException
			End If
			Try
				WFSaveDelegation(sResourceId, sXml)
			Catch ex As Exception
				Throw ex
			End Try
		End Sub

		''' <summary>
		''' Retrieve the base delegation list for a resource.
		''' </summary>
		''' <param name="strResourceId">The resource to retrieve for.</param>
		''' <returns>A data set containing the list.</returns>
		''' <remarks></remarks>
		Private Function WFGetDelegationListForRes(ByVal strResourceId As String) As DataSet
			Dim oDataAccess As DBAccess = New DBAccess
			Dim oDBParams As New ArrayList
			Dim dsDelegationList As New DataSet
			Dim sbSql As New StringBuilder
			sbSql.Append("select we.Entity, wpd.ParticipantType, wpd.ParticipantId, wpd.ParticipantCode, ")
			' The language id is placed in the SQL as a literal, with single quotes doubled.
			' Entities that have no PageContentId keep their raw name instead of a localized one.
			sbSql.Append("isnull(wpd.Enabled,0) as Enabled, case when we.PageContentId IS NULL then we.name else dbo.F_GetStringLookUp('" + Replace(sLangId, "'", "''") + "',  we.PageContentId, '" + sITD + "' ) end as Name,")
			' The Participant column depends on ParticipantType: RES gives a resource name or the
			' name of a contact with guest workflow access, SDR gives the participant description
			' found by code, and UDR gives a role name. Any other type, or no match, gives ''.
			sbSql.Append("isnull(CASE WHEN wpd.ParticipantType = 'RES' THEN ISNULL((SELECT R.Name FROM Resources R  WITH (NOLOCK) WHERE R.ResourceId = wpd.ParticipantId UNION select c.Name from Contact c  WITH (NOLOCK) inner join GuestAccess ga  WITH (NOLOCK) on ga.contactid = c.contactid where ga.EnableWorkflowAccess = 0x1 and c.contactID = wpd.ParticipantId), '') ")
			sbSql.Append("WHEN wpd.ParticipantType = 'SDR' THEN ISNULL((SELECT WP.Description FROM WorkflowParticipants WP  WITH (NOLOCK) WHERE WP.Code = wpd.ParticipantCode), '') ")
			sbSql.Append("WHEN wpd.ParticipantType = 'UDR' THEN ISNULL((SELECT R.Name FROM Role R  WITH (NOLOCK) WHERE R.RoleId = wpd.ParticipantId), '') END,'') AS Participant ")
			' The left join keeps every workflow entity even when this resource has no delegation
			' row for it; in that case the delegation columns are NULL and Enabled comes out as 0.
			sbSql.Append("from WorkflowEntity we left outer join workflowProcessDelegation wpd ")
			sbSql.Append("on we.Entity=wpd.Entity and wpd.ResourceId=? ")


			sbSql.Append("order by we.Name")

			Try
				' SqlGuid parses the string, so an id that is not a GUID throws here, and the
				' catch below wraps that error.
				oDBParams.Add(New CPDBParameter("@ResId", DbType.Guid, (New SqlTypes.SqlGuid(strResourceId).Value)))
				dsDelegationList = oDataAccess.ExecuteDataSet(sbSql.ToString, oDBParams, CommandType.Text, MissingSchemaAction.Add, 0)
				' A copy is returned because the Finally block disposes the loaded set after this
				' value is computed.
				Return dsDelegationList.Copy
			Catch ex As Exception
				' rethrow exception to DCT layer
				Throw New Exception(ex.Message, ex)
			Finally
				If Not dsDelegationList Is Nothing Then
					dsDelegationList.Dispose()
					dsDelegationList = Nothing
				End If
				If Not oDataAccess Is Nothing Then
					oDataAccess.ReleaseObjects()
					oDataAccess = Nothing
				End If
				If Not oDBParams Is Nothing Then oDBParams = Nothing
				If Not sbSql Is Nothing Then sbSql = Nothing
			End Try
		End Function

		''' <summary>
		''' Save the base delegation.
		''' </summary>
		''' <param name="sResourceId">The resource.</param>
		''' <param name="sXml">The XML containing the data.</param>
		''' <remarks></remarks>
		Private Sub WFSaveDelegation(ByVal sResourceId As String, ByVal sXml As String)
			Dim sbSql As New StringBuilder
			Dim oXmlF As New XmlDocument
			Dim oDBAccess As New DBAccess
			Dim prs As New ArrayList
			Dim node As XmlNode
			Dim nodeList As XmlNodeList
			Dim participantType As String = String.Empty

			Try
				' The posted XML arrives URL-encoded, so it is decoded before parsing.
				oXmlF.LoadXml(CP_decodeURL(sXml))

				sbSql.Append("INSERT INTO workflowProcessDelegation (ResourceId, Entity, ParticipantType, ParticipantId, ParticipantCode, EntityType, Enabled) ")
				sbSql.Append("VALUES (?, ?, ?, ?, ?, ?, ?)")

				' Rows that are not deleted and have an empty EntityId are treated as new and
				' inserted. Rows with deleted='1' match neither this query nor the update query,
				' so they are skipped.
				nodeList = oXmlF.SelectNodes("//table1[@deleted='0' and EntityId='']")
				' Add added records
				For Each node In nodeList
					participantType = node.SelectSingleNode("ParticipantType").InnerText.ToUpper
					Try
						' The parameters are bound by position to the "?" marks, so the order of
						' these Add calls must match the column list of the INSERT.
						prs.Add(New CPDBParameter("@ResourceId", DbType.Guid, GetGUID(sResourceId)))
						prs.Add(New CPDBParameter("@Entity", DbType.String, node.SelectSingleNode("Entity").InnerText))
						prs.Add(New CPDBParameter("@ParticipantType", DbType.String, participantType))
						prs.Add(New CPDBParameter("@ParticipantId", DbType.Guid, GetGUID(node.SelectSingleNode("ParticipantId").InnerText)))
						prs.Add(New CPDBParameter("@ParticipantCode", DbType.String, node.SelectSingleNode("ParticipantCode").InnerText))
						prs.Add(New CPDBParameter("@EntityType", DbType.String, node.SelectSingleNode("EntityType").InnerText))
						' CBool accepts "True"/"False" or numeric text; any other text throws and
						' stops the save before the commit.
						prs.Add(New CPDBParameter("@Enabled", DbType.Boolean, CBool(node.SelectSingleNode("Enabled").InnerText)))
						oDBAccess.ExecuteWithTran(sbSql.ToString, prs, CommandType.Text, 0)
						' The list is cleared so that the next row binds only its own seven
						' values.
						prs.Clear()
					Catch ex As Exception
						prs.Clear()
						Throw
					End Try
				Next
				prs.Clear()

				sbSql = New StringBuilder
				sbSql.Append("UPDATE workflowProcessDelegation SET ParticipantType=?,ParticipantId=?,ParticipantCode=?,Enabled=? ")
				sbSql.Append("WHERE Entity=? and ResourceId=? and EntityType=?")

				' Rows with an EntityId are updated, matched on Entity, ResourceId and EntityType;
				' the Add order below follows the SET columns first and then the WHERE columns.
				nodeList = oXmlF.SelectNodes("//table1[@deleted='0' and EntityId!='']")
				' Update existing records
				For Each node In nodeList
					participantType = node.SelectSingleNode("ParticipantType").InnerText.ToUpper
					prs.Add(New CPDBParameter("@ParticipantType", DbType.String, participantType))
					prs.Add(New CPDBParameter("@ParticipantId", DbType.Guid, GetGUID(node.SelectSingleNode("ParticipantId").InnerText)))
					prs.Add(New CPDBParameter("@ParticipantCode", DbType.String, node.SelectSingleNode("ParticipantCode").InnerText.ToUpper))
					prs.Add(New CPDBParameter("@Enabled", DbType.Boolean, CBool(node.SelectSingleNode("Enabled").InnerText)))
					prs.Add(New CPDBParameter("@Entity", DbType.String, node.SelectSingleNode("Entity").InnerText))
					prs.Add(New CPDBParameter("@ResourceId", DbType.Guid, GetGUID(sResourceId)))
					prs.Add(New CPDBParameter("@EntityType", DbType.String, node.SelectSingleNode("EntityType").InnerText))
					oDBAccess.ExecuteWithTran(sbSql.ToString, prs, CommandType.Text, 0)
					prs.Clear()
				Next

				' The commit runs only after both loops finish; any exception before this point
				' skips it.
				oDBAccess.CommitTran()
			Catch ex As Exception
				' rethrow exception to DCT layer
				Throw New Exception(ex.Message, ex.InnerException)
			Finally
				If Not oDBAccess Is Nothing Then
					oDBAccess.ReleaseObjects()
					oDBAccess = Nothing
				End If
				If Not prs Is Nothing Then prs = Nothing
			End Try
		End Sub

		Private Sub InitializePageContents()
			Try
				Dim oRequest As HttpRequest = HttpContext.Current.Request
				With oGlobal
					' The locale comes from the browser's Accept-Language header; CodeId and
					' LangId are read only after it is set.
					.CP_SetLocale(oRequest.ServerVariables("HTTP_ACCEPT_LANGUAGE"))
					sCodeId = .CodeId
					sLangId = .LangId
				End With
				' The comparison ignores case because of ToUpper; if the CompanyProfile setting is
				' missing, ToUpper throws, and the catch wraps that error.
				If System.Configuration.ConfigurationManager.AppSettings.Item("CompanyProfile").ToUpper.Equals("ITD") Then sITD = "1"
			Catch ex As Exception
				Throw New Exception(ex.Message, ex.InnerException)
			End Try
		End Sub
	End Class
End Namespace
