Imports System.ComponentModel
Imports System.Web
Imports System.Web.Services
Imports System.Web.Script.Services
Imports Albezo.CommonServices
Imports Albezo.CommonServices.Enumerations
Imports Albezo.CommonServices.DataTypes
Imports System.Xml
Imports System
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Xml.XPath
Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration

Imports Albezo.BusinessServices.ConfigurableFields
Imports System.Web.Script.Serialization
Imports Albezo.CommonServices.WebSecurity

Namespace Service
<ToolboxItem(False)> _
<ScriptService()> _
Public Class UDFService
	Inherits Core.ServiceBase

#Region "UDF APIs"
	<WebMethod(EnableSession:=True)> _
	Public Function GetUDFConfig(ByVal session As String, ByVal actionResourceId As String, _
			   ByVal ui As String, ByVal entity As Integer, ByVal entityId As String, ByVal additionalId As String) As String
		SetSource(New StackFrame())
		Dim udfConfig As String = String.Empty
		Try
			' Every web method checks the session first and, on failure, returns the expiry XML
			' from HandleSessionExpired instead of its normal payload, so callers must recognise
			' that reply before they parse the result.
			If Not ValidateSession(HttpContext.Current.Request.Browser, session, actionResourceId, ui, HttpContext.Current.Request.UserAgent) Then
				Return HandleSessionExpired()
			End If
			' CType to Byte throws OverflowException for entity values outside 0 to 255 (for
			' example 300), which the Catch below turns into an empty string result.
			Dim ConfigurableFields As New BusinessServices.ConfigurableFields.ConfigurableFields With {.Entity = CType(entity, Byte), .EntityId = entityId, .AdditionalId = additionalId, .ResourceId = actionResourceId}
			' The configuration is always requested in "Edit" mode, with an empty second argument.
			udfConfig = ConfigurableFields.GetUDFConfigString("Edit", "")
		Catch ex As Exception
			' On any exception the caller receives an empty string rather than a fault, so an
			' empty reply means either no configuration or a failure.
			udfConfig = ""

			myEx.CopyError(ex, True)
		End Try
		Return udfConfig
	End Function

	<WebMethod(EnableSession:=True)> _
	Public Function GetUDFValue(ByVal session As String, ByVal actionResourceId As String, _
						ByVal ui As String, ByVal entity As Integer, ByVal entityId As String, ByVal additionalId As String, _
						ByVal clientPortal As String, ByVal requestTemplate As String) As String
		SetSource(New StackFrame())
		Dim udfValue As String = String.Empty
		Try
			If Not ValidateSession(HttpContext.Current.Request.Browser, session, actionResourceId, ui, HttpContext.Current.Request.UserAgent) Then

				Return HandleSessionExpired()
			End If

			' Only the exact string "1" turns on the client portal and template flags; any other
			' value, including Nothing, leaves them False.
			Dim ConfigurableFields As New BusinessServices.ConfigurableFields.ConfigurableFields With { _
								.Entity = CType(entity, Byte), _
								.EntityId = entityId, _
								.AdditionalId = additionalId, _
								.ResourceId = actionResourceId, _
				   .IsClientPortal = IIf(clientPortal = "1", True, False), _
				   .IsTemplate = IIf(requestTemplate = "1", True, False)}


			udfValue = ConfigurableFields.GetUDFValue("")
		Catch ex As Exception
			udfValue = ""

			myEx.CopyError(ex, True)
		End Try
		Return udfValue
	End Function

	<WebMethod(EnableSession:=True)> _
	Public Function SaveUDF(ByVal session As String, ByVal actionResourceId As String, ByVal ui As String, ByVal sxmlUDF As String, _
				   ByVal clientPortal As String, ByVal requestTemplate As String) As String
		SetSource(New StackFrame())
		' The result is a numeric code sent as a string: Save's return value on success, -7 for
		' empty XML, -2 for any other exception.
		Dim nReturnValue As Integer = - 1
		Try
			If Not ValidateSession(HttpContext.Current.Request.Browser, session, actionResourceId, ui, HttpContext.Current.Request.UserAgent) Then
				Return HandleSessionExpired()
			End If
			myEx.SetLog(CPLogLevelType.Checkpoint, sxmlUDF, "[sxmlUDF]")
			' Len returns 0 for Nothing as well as for an empty string, so both skip the save and
			' yield -7.
			If (Len(sxmlUDF) > 0) Then
				Dim ConfigurableFields As New BusinessServices.ConfigurableFields.ConfigurableFields
				With ConfigurableFields
					.IsClientPortal = IIf(clientPortal = "1", True, False)
					.IsTemplate = IIf(requestTemplate = "1", True, False)
					.sxmlUDF = sxmlUDF
					.ResourceId = actionResourceId
				End With
				nReturnValue = ConfigurableFields.Save (true)

			Else
				nReturnValue = -7
			End If

		Catch ex As BusinessServices.ConfigurableFields.UDFCalcException
			Throw New System.Exception("UdfCalcErr")
		Catch ex As Exception
			nReturnValue = -2

			myEx.CopyError(ex, True)
		End Try
		Return nReturnValue.ToString()
	End Function

	<WebMethod(EnableSession:=True)> _
	Public Function GetSearchInfo(ByVal session As String, ByVal actionResourceId As String, _
						  ByVal ui As String, ByVal sEntity As String, _
						  ByVal sEntityId As String, ByVal sSrchStr As String, _
						  ByVal sUDFCondStr As String, ByVal sUDFUDFCondStr As String, ByVal sGwgp As String, _
						  ByVal sWgrp As String, ByVal sBillingOfficeId As String, ByVal sItem As String) As String
		Dim ds As New DataSet
		Dim _strJSON As String = String.Empty
		SetSource(New StackFrame())
		Try
			If Not ValidateSession(HttpContext.Current.Request.Browser, session, actionResourceId, ui, HttpContext.Current.Request.UserAgent) Then
				Return HandleSessionExpired()
			End If

			Dim oFields As New BusinessServices.ConfigurableFields.ConfigurableFields
			Dim oCodeItems As New CodeItems
			Dim oCodeItem As CodeItem
			Dim jss As New JavaScriptSerializer
			Dim sQP As String = String.Empty
			' The setting is converted implicitly to Integer and caps how many rows become search
			' results.
			Dim nMaxResults As Integer = ConfigurationManager.AppSettings.Item("Fields.MaxSearchResult")

			ds = oFields.GetSearchInfo(sEntity, sEntityId, sSrchStr, actionResourceId,
									  sUDFCondStr, sUDFUDFCondStr, sGwgp, sWgrp, sBillingOfficeId, sItem)

			' With no table or no rows, oCodeItems stays empty and the method returns the JSON of
			' an empty list.
			If (ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0) Then
				Dim j As Integer = 0
				For Each row As DataRow In ds.Tables(0).Rows
					' The counter stops the copy once the cap is reached; for example, with a cap
					' of 50 and 80 matching rows only the first 50 are returned.
					If (j >= nMaxResults) Then
						Exit For
					End If

					oCodeItem = New CodeItem()
					' Each row needs Description and CodeDetail columns; a missing column or a
					' failed conversion lands in the Catch, and the method then returns an empty
					' string instead of JSON.
					oCodeItem.Text = row("Description")
					oCodeItem.Value = row("CodeDetail").ToString

					oCodeItem.Selected = False
					oCodeItems.Add(oCodeItem)
					j = j + 1
				Next

			End If
			' The limit is raised above the serializer's default of 2097152 characters, because
			' Serialize throws when its output is longer than MaxJsonLength.
			jss.MaxJsonLength = 9000000
			_strJSON = jss.Serialize(oCodeItems)
		Catch ex As Exception
			myEx.CopyError(ex, True)
		End Try
		Return _strJSON
	End Function

	<WebMethod(EnableSession:=True)> _
	Public Function GenerateCriteriaXML(ByVal session As String, ByVal actionResourceId As String, _
			   ByVal ui As String, ByVal sEntity As String, ByVal sBillingOfficeId As String) As String
		Dim _Criteria As String = String.Empty
		SetSource(New StackFrame())
		Try
			If Not ValidateSession(HttpContext.Current.Request.Browser, session, actionResourceId, ui, HttpContext.Current.Request.UserAgent) Then
				Return HandleSessionExpired()
			End If

			Dim oUDFCondExp As BusinessServices.ConfigurableFields.UDFConditionExpression ' v2.0.6.0
			oUDFCondExp = New BusinessServices.ConfigurableFields.UDFConditionExpression(sEntity, sBillingOfficeId) ' v2.0.5.3 ' v2.0.6.0
			' The criteria string comes straight from the expression object built for this entity
			' and billing office; on an exception it stays empty.
			_Criteria = oUDFCondExp.GetSelectedExpressions ' v2.0.6.0
		Catch ex As Exception
			myEx.CopyError(ex, True)
		End Try
		Return _Criteria
	End Function

	<WebMethod(EnableSession:=True)> _
	Public Function GetUDFPurgeSelectedOptions(ByVal session As String, ByVal actionResourceId As String, ByVal ui As String, _
								ByVal sEntity As String, ByVal sBillingOfficeId As String, _
					   ByVal sUdfCriteria As String) As String
		Dim _Criteria As String = String.Empty
		Dim nodeXpato As String = String.Empty
		Dim nodeXad As String = String.Empty

		Dim xmlDoc As New XmlDocument
		' With no resolver, the loaded XML cannot pull in external entities or DTDs.
		xmlDoc.XmlResolver = Nothing
		SetSource(New StackFrame())

		Dim xNodelist As XmlNodeList = Nothing

		Try
			If Not ValidateSession(HttpContext.Current.Request.Browser, session, actionResourceId, ui, HttpContext.Current.Request.UserAgent) Then
				Return HandleSessionExpired()
			End If

			xmlDoc.LoadXml(sUdfCriteria)
			If (Not xmlDoc Is Nothing) Then
				xNodelist = xmlDoc.SelectNodes("//udfcriteriastring/root")

				' The input must hold exactly two root elements under udfcriteriastring; the first
				' is passed as nodeXpato and the second as nodeXad, and any other count returns an
				' empty string.
				If ((Not xNodelist Is Nothing) AndAlso xNodelist.Count = 2) Then
					nodeXpato = xNodelist.Item(0).OuterXml
					nodeXad = xNodelist.Item(1).OuterXml

					If (nodeXpato.Length > 0 And nodeXad.Length > 0) Then
						Dim oUDFCondExp As BusinessServices.ConfigurableFields.UDFConditionExpression
						oUDFCondExp = New BusinessServices.ConfigurableFields.UDFConditionExpression(sEntity, sBillingOfficeId) ' v2.0.5.3
						_Criteria = oUDFCondExp.Get_UDF_PurgeSelectedOptions(actionResourceId, nodeXpato, nodeXad)

						' start added v2.0.6.3
						Dim XmlDocOldCriteria As New XmlDocument
						XmlDocOldCriteria.XmlResolver = Nothing
						XmlDocOldCriteria.LoadXml(sUdfCriteria)

						Dim XmlDocNewCriteria As New XmlDocument
						XmlDocNewCriteria.LoadXml(_Criteria)

						' These ItemName values mark fields that were already selected in the
						' incoming criteria, and the loop below flags them in the new result.
						Dim xList As XmlNodeList = XmlDocOldCriteria.SelectNodes("//udfcriteriastring/root/u/ItemName")
						Dim i As Integer = 0
						Dim xNewNode As XmlNode = Nothing
						Dim xTheFind As XmlNode = Nothing
						' For each old item name, the matching udfs/itemname element in the new
						' XML gets a sibling <trigger>1</trigger>; for example, ItemName "Colour"
						' adds a trigger next to <itemname>Colour</itemname>, and names with no
						' match are skipped.
						For i = 0 To xList.Count - 1
							xNewNode = XmlDocNewCriteria.CreateElement("trigger")
							xNewNode.InnerXml = "1"
							' XPathLiteral quotes the name so that apostrophes or double quotes in
							' it still form a valid XPath expression.
							xTheFind = XmlDocNewCriteria.SelectSingleNode("//udfs/itemname[.=" & XPathLiteral(xList.Item(i).InnerXml) & "]")

							If Not xTheFind Is Nothing Then
								xTheFind.ParentNode.AppendChild(xNewNode)
							End If
							xNewNode = Nothing
						Next
						' The reply is the new criteria including the added trigger elements, not
						' the raw result of Get_UDF_PurgeSelectedOptions.
						_Criteria = XmlDocNewCriteria.OuterXml
						xList = Nothing
						XmlDocNewCriteria = Nothing
						' end added v2.0.6.3
					End If
				End If
			End If
		Catch ex As Exception
			myEx.CopyError(ex, True)
		End Try
		Return _Criteria
	End Function

#End Region ' UDF APIs

	''' <summary>
	''' a unified session expiry act...
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Private Function HandleSessionExpired() As String
		Return "<error><page>/Session/SessionExpired.aspx</page></error>"
	End Function

	''' <summary>
	''' Builds an XPath string literal for any text, since XPath 1.0 has no escape character inside
	''' quotes.
	''' </summary>
	Private Function XPathLiteral(ByVal s As String) As String
		' Text without apostrophes is simply wrapped in single quotes, for example abc becomes
		' 'abc'.
		If Not s.Contains("'") Then Return "'" & s & "'"
		If Not s.Contains("""") Then Return """" & s & """"
		' When both quote kinds occur, each apostrophe is split out as its own double-quoted
		' piece, so It's "x" becomes concat('It',"'",'s "x"').
		Return "concat('" & s.Replace("'", "',""'"",'") & "')"
	End Function

End Class
End Namespace
