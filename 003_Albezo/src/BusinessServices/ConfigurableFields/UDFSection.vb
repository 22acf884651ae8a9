' Loads, edits and saves one configurable field section of an entity type: its name, caption
' settings, order, header text with embedded links, and the code/text fields laid out in it for a
' UI format. Public methods pass through to private DA functions that build SQL against
' UDFSection, UDFLayout, UDFUISection, UDFUIFormat, PageContent and UDFSectionLinks and run it
' through DBAccess with positional "?" parameters. The entity, section id, language, format id and
' UI section id given to the constructors, plus the ITD flag read from app settings, feed every
' query, so they must be set before loading or saving. GetSectionDetails fills the section values
' and the used and available field DataSets, and parsing the header text builds the link list that
' DASaveSectionDetails writes out through SaveSectionHeaderLinks. NullId is the SectionId written
' for fields kept in the available list rather than placed in a section.
Imports System
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Collections
Imports System.Web
Imports System.Web.Configuration
Imports Albezo.CommonServices
Imports Albezo.CommonServices.DataAccess
Imports Albezo.Core
Imports System.Reflection


Namespace BusinessServices.ConfigurableFields

	Public Class UDFSection
		Inherits Core.BusinessBase

#Region "Class Members"

#Region "Properties and Constants"

		Private msEntity As String = String.Empty
		Private msSectionId As String = String.Empty
		Private msSectionName As String = String.Empty
		Private miSectionOrder As Integer = 0
		Private mbSectionLayoutStyle As Boolean = False
		''' <summary>
		''' -1 stands for "no PageContent row"; GetSectionDetails maps a DB null to -1, and both
		''' insert and update turn -1 back into DBNull.
		''' </summary>
		Private miPageContentId As Integer = -1
		Private mbCustomCaption As Boolean = True
		Private msDisplayName As String = String.Empty
		Private msLangId As String = "E"
		''' <summary>
		''' Set by GetITDFlag in each constructor; when True, caption subqueries prefer ContentITD
		''' over ContentShort and F_GetCaption receives True.
		''' </summary>
		Private mbITD As Boolean = True

		''' <summary>
		''' Filled by GetSectionDetails with the fields placed in this section for msFormatId.
		''' </summary>
		Private mdsUsedFields As DataSet
		''' <summary>
		''' Filled by GetSectionDetails with the fields still in the available list for msFormatId,
		''' including when no section is loaded yet.
		''' </summary>
		Private mdsAvailFields As DataSet
		Private msFormatName As String = String.Empty
		''' <summary>
		''' Starts as NullId, so a section built with the short constructor still filters its
		''' queries on a format id.
		''' </summary>
		Private msFormatId As String = NullId
		Private msUDFSectionName As String = String.Empty
		Private msUDFSectionId As String = String.Empty
		''' <summary>
		''' Used both as the default format id and as the SectionId of layout rows that belong to no
		''' section.
		''' </summary>
		Public Const NullId As String = "00000000-0000-0000-0000-000000000000"

		Private msHeaderText As String = String.Empty
		Private mbShowHeader As Boolean = True
		''' <summary>
		''' Stored in and read from the HdrDispLines column.
		''' </summary>
		Private miNumofLinesInHeader As Integer = 0

		''' <summary>
		''' Holds one "name|url" string per link found in the header text; ParseSectionHeader fills
		''' it and SaveSectionHeaderLinks writes it out.
		''' </summary>
		Private lstHeaderLinks As New ArrayList

#End Region


#End Region


#Region "Constructor"


		' <summary>
		' Constructor for the UDFSection class with only EntityType
		' </summary>
		' <param name="sEntity">the field entity of the section</param>
		' <param name="sLangId">the UI language of the section</param>
		' <remarks></remarks>
		Public Sub New(ByVal sEntity As String, ByVal sSectionId As String, ByVal sLangId As String)
			msEntity = sEntity
			msSectionId = sSectionId
			msLangId = sLangId
			' Leaves msFormatId at NullId and msUDFSectionId empty, so DAGetUDFSection filters on
			' format NullId and adds no UI section filter.
			mbITD = GetITDFlag()
		End Sub

		' <summary>
		' Constructor for the UDFSection class
		' </summary>
		' <param name="sEntity">the field entity of the section</param>
		' <param name="sLangId">the UI language of the section</param>
		' <param name="sUDFSectionId">the code entity and format of the section</param>
		' <remarks></remarks>
		Public Sub New(ByVal sEntity As String, ByVal sFormatId As String, ByVal sUDFSectionId As String, ByVal sSectionId As String, ByVal sLangId As String)
			msEntity = sEntity
			msSectionId = sSectionId
			msLangId = sLangId
			' Assigned straight to the fields, bypassing the FormatId setter, so an empty
			' sFormatId stays empty and DAGetUDFSection then adds no format filter; non-empty ids
			' must be GUID text because they go through New Guid.
			msUDFSectionId = sUDFSectionId
			msFormatId = sFormatId
			' Evaluated on every construction, so a change to the CompanyProfile setting takes
			' effect for each new instance.
			mbITD = GetITDFlag()
		End Sub

#End Region


#Region "Public Properties"

		Public Property Entity() As String
			Get
				Return msEntity
			End Get
			Set(ByVal Value As String)
				msEntity = Value
			End Set
		End Property

		Public Property SectionId() As String
			Get
				Return msSectionId
			End Get
			Set(ByVal Value As String)
				msSectionId = Value
			End Set
		End Property

		Public Property SectionName() As String
			Get
				Return msSectionName
			End Get
			Set(ByVal Value As String)
				msSectionName = Value
			End Set
		End Property

		Public Property DisplayName() As String
			Get
				Return msDisplayName
			End Get
			Set(ByVal Value As String)
				msDisplayName = Value
			End Set
		End Property

		Public Property SectionOrder() As Integer
			Get
				Return miSectionOrder
			End Get
			Set(ByVal Value As Integer)
				miSectionOrder = Value
			End Set
		End Property

		Public Property SectionLayoutStyle() As Boolean
			Get
				Return mbSectionLayoutStyle
			End Get
			Set(ByVal Value As Boolean)
				mbSectionLayoutStyle = Value
			End Set
		End Property

		Public Property PageContentId() As Integer
			Get
				Return miPageContentId
			End Get
			Set(ByVal Value As Integer)
				miPageContentId = Value
			End Set
		End Property

		Public Property CustomCaption() As Boolean
			Get
				Return mbCustomCaption
			End Get
			Set(ByVal Value As Boolean)
				mbCustomCaption = Value
			End Set
		End Property

		Public Property UsedFields() As DataSet
			Get
				Return mdsUsedFields
			End Get
			Set(ByVal Value As DataSet)
				mdsUsedFields = Value
			End Set
		End Property

		Public Property AvailFields() As DataSet
			Get
				Return mdsAvailFields
			End Get
			Set(ByVal Value As DataSet)
				mdsAvailFields = Value
			End Set
		End Property

		Public Property FormatName() As String
			Get
				Return msFormatName
			End Get
			Set(ByVal Value As String)
				msFormatName = Value
			End Set
		End Property

		Public Property FormatId() As String
			Get
				Return msFormatId
			End Get
			Set(ByVal Value As String)
				' An empty string maps to NullId, keeping the field a valid GUID string for the
				' Guid conversions in the queries.
				If Value.Length = 0 Then
					Value = NullId
				End If
				msFormatId = Value
			End Set
		End Property

		Public Property ai() As String
			Get
				Return msUDFSectionName
			End Get
			Set(ByVal Value As String)
				msUDFSectionName = Value
			End Set
		End Property

		Public Property UDFSectionId() As String
			Get
				Return msUDFSectionId
			End Get
			Set(ByVal Value As String)
				msUDFSectionId = Value
			End Set
		End Property


		Public Property SectionHeader() As String
			Get
				Return msHeaderText
			End Get
			Set(ByVal Value As String)
				' The link list is cleared and rebuilt on every assignment, so HeaderLinks always
				' matches the current text and empty text leaves it empty.
				msHeaderText = Value
				lstHeaderLinks.Clear()
				If msHeaderText.Length > 0 Then
					ParseSectionHeader()
				End If
			End Set
		End Property

		Public ReadOnly Property HeaderLinks() As ArrayList
			Get
				' Returns the field itself, so a caller adding or removing entries changes what
				' SaveSectionHeaderLinks will write.
				Return lstHeaderLinks
			End Get
		End Property

		Public Property ShowHeader() As Boolean
			Get
				Return mbShowHeader
			End Get
			Set(ByVal Value As Boolean)
				mbShowHeader = Value
			End Set
		End Property

		Public Property HeaderLines() As Integer
			Get
				Return miNumofLinesInHeader
			End Get
			Set(ByVal Value As Integer)
				miNumofLinesInHeader = Value
			End Set
		End Property

#End Region


#Region "Common Public Methods"

		''' <summary>
		'''     Gets available sections of a given entity type.
		''' </summary>
		''' <returns>A DataSet instance.</returns>
		Public Function GetSectionLists() As DataSet
			Try
				' False selects list mode: every section of the entity, narrowed by the current
				' format and UI section ids.
				Return DAGetUDFSection(False)
			Catch ex As Exception
				Throw ex
			End Try
		End Function

		''' <summary>
		'''     Gets section details based on a given sectionId.
		''' </summary>
		''' <returns>True if succeeded.</returns>
		Public Function GetSectionDetails() As Boolean
			Dim bReturn As Boolean = False
			Dim dsResult As DataSet
			Dim drResult As DataRow

			Try
				' Details mode returns Nothing when msSectionId is empty, which sends control to
				' the Else branch below.
				dsResult = DAGetUDFSection(True)

				If Not dsResult Is Nothing Then
					' Each row overwrites the same fields, so with more than one row the last one
					' wins.
					For Each drResult In dsResult.Tables(0).Rows
						msSectionName = drResult("SectionName")
						' DB null captions become an empty string rather than raising on the
						' String conversion.
						msDisplayName = CType(IIf(IsDBNull(drResult("SectionCaption")), "", drResult("SectionCaption")), String)
						miSectionOrder = CType(drResult("SectionOrder"), Integer)
						mbSectionLayoutStyle = CType(drResult("SectionLayoutStyle"), Boolean)
						miPageContentId = CType(IIf(IsDBNull(drResult("PageContentId")), -1, drResult("PageContentId")), Integer)
						mbCustomCaption = CType(drResult("bCustomCaption"), Boolean)
						msHeaderText = CType(IIf(IsDBNull(drResult("HeaderTxt")), "", drResult("HeaderTxt")), String)
						mbShowHeader = CType(drResult("bShowHeader"), Boolean)
						' Writes msHeaderText directly instead of using the SectionHeader setter,
						' so links are not parsed here; the ParseSectionHeader call after the loop
						' does that.
						miNumofLinesInHeader = CType(drResult("HdrDispLines"), Integer)

						' Both field lists are read with the current msFormatId, so format and
						' section must already be set.
						mdsUsedFields = DAGetSectionFields(True, msFormatId)
						mdsAvailFields = DAGetSectionFields(False, msFormatId)
					Next
				Else
					' A new section with no id still needs the available fields so a layout can be
					' built for it.
					mdsAvailFields = DAGetSectionFields(False, msFormatId)
				End If
				ParseSectionHeader()
				bReturn = True

			Catch ex As Exception
				Throw ex
			Finally
			End Try

			Return bReturn
		End Function

		''' <summary>
		'''     Saves the order of the sections.
		''' </summary>
		''' <param name="htList">List of section ids keyed by their order.</param>
		''' <returns>True if succeeded.</returns>
		Public Function SaveSectionLists(ByVal htList As Hashtable) As Boolean
			' Keys are section orders and values section id strings; an empty table writes nothing
			' and the function returns its default value False.
			If htList.Count > 0 Then
				Try
					Return DASaveSectionLists(htList)
				Catch ex As Exception
					Throw ex
				End Try
			End If
		End Function

		''' <summary>
		'''     Saves (adds/updates/deletes) a Section into database.
		''' </summary>
		''' <param name="iAction">1: Update; 0: Add; 2: Delete.</param>
		''' <returns>True if succeeded.</returns>
		Public Function SaveSectionDetails(ByVal iAction As Integer) As Boolean
			Dim bResult As Boolean = False

			Try
				' iAction 0 adds, 1 updates, 2 deletes; any other value builds no statement.
				bResult = DASaveSectionDetails(iAction)

			Catch ex As Exception
				Throw ex
			End Try

			Return bResult
		End Function

		''' <summary>
		''' hs maps item order to field name for fields placed in this section; hsAvail maps item
		''' order to field name for fields left in the available list of the format.
		''' </summary>
		Public Function SaveSectionLayoutDetail(ByVal hs As Hashtable, ByVal hsAvail As Hashtable) As Boolean
			Dim bResult As Boolean = False

			Try
				bResult = DASaveSectionLayoutDetail(hs, hsAvail)
			Catch ex As Exception
				Throw ex
			End Try

			Return bResult
		End Function

		''' <summary>
		''' Returns the Code fields of the entity with their ordering in the 'Edit' format: tab
		''' order from the UI section (or the default UI section), group order from the section,
		''' then item order; category is 0 for fields in a real section, 1 for NullId rows and 2 for
		''' fields with no layout row. Missing orders become 999999999 so they sort last; for
		''' example, a field with no layout row gets category 2 and group order 999999999.
		''' </summary>
		Public Function GetCodeFieldsLayoutOrder() As DataSet
			Dim dbAccess As DBAccess = New DBAccess
			Dim dbParams As ArrayList = Nothing
			Dim dsResults As New DataSet
			Dim sbBuilder As New System.Text.StringBuilder

			Try
				dbParams = New ArrayList
				dbParams.Add(New CPDBParameter("@Entity", DbType.String, msEntity))
				' For Engagement with a non-empty msSectionId, that value is bound as
				' @BillingOffice and EngagementCodes limits the rows to codes with Unused=0 for
				' that office.
				If String.Compare(msEntity, "Engagement", False) = 0 And msSectionId.Length > 0 Then

					With sbBuilder
						.Append("SELECT cm.entity, cm.field, ")
						.Append("ISNULL(udfui.UISectionOrder,def.uisectionorder) as taborder, ")
						.Append("ISNULL(us.SectionOrder, 999999999) as grouporder, ")
						.Append("ISNULL(ul.sectionitemorder, 999999999) as itemorder, ")
						.Append("CASE WHEN us.sectionid is null THEN 2 when us.sectionid='" & BusinessServices.ConfigurableFields.UDFSection.NullId & "' then 1 ELSE 0 END AS category ")
						.Append("FROM cpmetadata cm WITH (NOLOCK) ")
						.Append("LEFT OUTER JOIN EngagementCodes ec  WITH (NOLOCK) ON ec.EngagementCodeId = cm.entity+cm.field ")
						.Append("LEFT OUTER JOIN (udflayout ul WITH (NOLOCK) ")
						.Append("INNER JOIN udfuiformat uf WITH (NOLOCK) on ul.udfuiformatid = uf.udfuiformatid and ul.Entity=@Entity and uiformatname='Edit') on ul.entity=cm.entity and ul.field=cm.field ")
						.Append("LEFT OUTER JOIN udfsection us WITH (NOLOCK) ON us.sectionid = ul.sectionid  ")
						.Append("LEFT OUTER JOIN udfuisection udfui on udfui.UDFUISectionId = us.UDFUISectionId  ")
						.Append("LEFT OUTER JOIN titledefinition t WITH (NOLOCK) ON t.item = cm.entity+cm.field ")
						.Append("CROSS JOIN dbo.FT_GetUDFDefaultUISection(@Entity,'Edit','E',0,'') def ")
						' Only rows whose effective InternalSectRef has 'E' as its fourth
						' character are kept, using the default UI section's value when the
						' field's section has none.
						.Append("WHERE cm.entity=@Entity and cm.field like 'Code%' AND SUBSTRING(isNull(udfui.InternalSectRef,def.InternalSectRef),4,1)='E' AND cm.hidden=0 And ec.Unused=0 and ec.BillingofficeId=@BillingOffice ")
						.Append("order by category, taborder, grouporder, itemorder, cm.field ")
					End With

					dbParams.Add(New CPDBParameter("@BillingOffice", DbType.Guid, Utility.GetGUID(msSectionId)))
				Else

					With sbBuilder
						.Append("SELECT cm.entity, cm.field, ")
						.Append("ISNULL(udfui.UISectionOrder,def.uisectionorder) as taborder, ")
						.Append("ISNULL(us.SectionOrder, 999999999) as grouporder, ")
						.Append("ISNULL(ul.sectionitemorder, 999999999) as itemorder, ")
						.Append("CASE WHEN us.sectionid is null THEN 2 when us.sectionid='" & BusinessServices.ConfigurableFields.UDFSection.NullId & "' then 1 ELSE 0 END AS category ")
						.Append("FROM cpmetadata cm WITH (NOLOCK) ")
						.Append("LEFT OUTER JOIN (udflayout ul WITH (NOLOCK) ")
						.Append("INNER JOIN udfuiformat uf WITH (NOLOCK) on ul.udfuiformatid = uf.udfuiformatid and ul.Entity=@Entity and uiformatname='Edit') on ul.entity=cm.entity and ul.field=cm.field ")
						.Append("LEFT OUTER JOIN udfsection us WITH (NOLOCK) ON us.sectionid = ul.sectionid  ")
						.Append("LEFT OUTER JOIN udfuisection udfui on udfui.UDFUISectionId = us.UDFUISectionId  ")
						.Append("LEFT OUTER JOIN titledefinition t WITH (NOLOCK) ON t.item = cm.entity+cm.field ")
						.Append("CROSS JOIN dbo.FT_GetUDFDefaultUISection(@Entity,'Edit','E',0,'') def ")
						.Append("WHERE cm.entity=@Entity and cm.field like 'Code%' AND SUBSTRING(isNull(udfui.InternalSectRef,def.InternalSectRef),4,1)='E' ")
						.Append("order by category, taborder, grouporder, itemorder, cm.field ")
					End With
				End If

				dsResults = dbAccess.ExecuteDataSet(sbBuilder.ToString(), dbParams, CommandType.Text, MissingSchemaAction.Add, CommandTimeout)
				' A copy is returned because the Finally block disposes dsResults before the
				' caller can use it.
				Return dsResults.Copy
			Catch ex As Exception
				Throw New Exception(ex.Message, ex)
			Finally
				'clean up
				If Not dsResults Is Nothing Then
					dsResults.Dispose()
				End If

				If Not dbAccess Is Nothing Then
					' ReleaseObjects runs on success and failure, so the DBAccess instance is
					' never reused after this call.
					dbAccess.ReleaseObjects()
				End If

				dbParams = Nothing
				sbBuilder = Nothing
			End Try

		End Function

#End Region

#Region "Common Private Methods"

		''' <summary>
		'''     Parses the Section header and create the links and optional text
		''' </summary>
		''' <remarks></remarks>
		Private Sub ParseSectionHeader()
			' Links are marked in the header text by pairs of the 'ÿ' character; text outside the
			' pairs adds no link and stays only in msHeaderText.
			Dim strArray() As String = {"", ""}
			Dim strTemp As String = String.Empty
			If msHeaderText.Length > 0 Then
				If msHeaderText.Contains("ÿ") Then
					' The lazy pattern makes each pair its own match, so "ÿAÿ text ÿBÿ" yields two
					' matches instead of one spanning both.
					Dim matchresults As MatchCollection = Regex.Matches(msHeaderText, "ÿ.+?ÿ", RegexOptions.None)
					If matchresults.Count > 0 Then

						Dim iCount As Integer = 0
						Dim iPosition As Integer = 0
						For Each match As Match In matchresults 'Our aggregated list of matches from the string
							strTemp = Regex.Replace(match.Value, "ÿ", String.Empty)

							'if the first character is "=" then new url is supplied, if missing, then it is link
							If CType(strTemp.First, String) = "=" Then
								strTemp = "NewLink" + iCount.ToString + strTemp
							ElseIf Not strTemp.Contains("=") Then
								strTemp = "NewLink" + iCount.ToString + "=" + strTemp
							End If

							' Split at the first '=', so for "Docs=page1" the name is "Docs", the
							' stored entry is "Docs|page1", and any later '=' stays in the url
							' part.
							iPosition = strTemp.IndexOf("=")

							If lstHeaderLinks Is Nothing Then
								lstHeaderLinks = New ArrayList
							End If
							' This method only appends; the setter clears the list before calling
							' it.
							lstHeaderLinks.Add(strTemp.Substring(0, iPosition) + "|" + strTemp.Substring(iPosition + 1, strTemp.Length - (iPosition + 1)))
							iCount = iCount + 1
							iPosition = 0
						Next
					End If
				End If
			End If
		End Sub

		''' <summary>
		'''     Gets available sections (and details) of a given entity and formatId.
		''' </summary>
		''' <param name="bShowDetailsInfo">True - show with section details; False - just list the sections.</param>
		''' <returns>A DataSet instance (only 1 table).</returns>
		Private Function DAGetUDFSection(ByVal bShowDetailsInfo As Boolean) As DataSet
			' Builds the section query with three caption subqueries over PageContent; list mode
			' falls back to SectionName when PageContentId is null or bCustomCaption is 1, details
			' mode only when PageContentId is null.
			Dim dbAccess As DBAccess = New DBAccess
			Dim dbParams As ArrayList = New ArrayList
			Dim dsResults As New DataSet
			Dim sbBuilder As New System.Text.StringBuilder
			Dim FormatCap As String = String.Empty
			Dim UIFormcap As String = String.Empty
			Dim SectCap As String = String.Empty

			' With an empty entity no query runs and a copy of an empty DataSet with no tables is
			' returned.
			If msEntity.Length > 0 Then
				Try

					FormatCap = "(Select pc1.ContentShort From PageContent pc1  WITH (NOLOCK) WHERE "
					UIFormcap = "(Select pc2.ContentShort From PageContent pc2  WITH (NOLOCK) WHERE "
					SectCap = "(Select pc3.ContentShort From PageContent pc3  WITH (NOLOCK) WHERE "

					' The ITD form uses ContentITD when present and ContentShort otherwise.
					If mbITD Then
						FormatCap = "(Select ISNULL(pc1.ContentITD,pc1.ContentShort) From PageContent pc1  WITH (NOLOCK) WHERE "
						UIFormcap = "(Select ISNULL(pc2.ContentITD,pc2.ContentShort) From PageContent pc2  WITH (NOLOCK) WHERE "
						SectCap = "(Select ISNULL(pc3.ContentITD,pc3.ContentShort) From PageContent pc3  WITH (NOLOCK) WHERE "
					End If

					If bShowDetailsInfo Then
						' Details mode needs a section id, and Nothing is returned at once when
						' there is none.
						If msSectionId.Length = 0 Then
							Return Nothing
						End If
						sbBuilder.Append("SELECT uf.UDFUIFormatId,uf.UIFormatName, CASE WHEN (uf.PageContentId IS NULL) THEN uf.UIFormatName ELSE ")
						sbBuilder.Append(FormatCap)
						sbBuilder.Append("pc1.PageContentId = uf.PageContentId AND pc1.Language = ?) END as FormatCaption, ")
						sbBuilder.Append("us.UDFUISectionId, us.UISectionName, CASE WHEN (us.PageContentId IS NULL) THEN us.UISectionName ELSE ")
						sbBuilder.Append(UIFormcap)
						sbBuilder.Append("pc2.PageContentId = us.PageContentId AND pc2.Language = ?) END as UISectionCaption, ")
						sbBuilder.Append("u.SectionId, u.SectionName, ")
						sbBuilder.Append("CASE WHEN (u.PageContentId IS NULL) THEN u.SectionName ELSE ")
						sbBuilder.Append(SectCap)
						sbBuilder.Append("pc3.PageContentId = u.PageContentId AND pc3.Language = ?) END  As SectionCaption, ")
						sbBuilder.Append("u.SectionOrder, u.SectionLayoutStyle, u.PageContentId , u.bCustomCaption")
						sbBuilder.Append(", uf.PageContentId As UdfUIPageContent, us.PageContentId As UISectpageContent, u.PageContentId As GroupPageContent, u.HeaderTxt, u.bShowHeader, u.HdrDispLines ")
						sbBuilder.Append("FROM UDFSection u  WITH (NOLOCK) INNER JOIN UDFUISection us WITH (NOLOCK) ON u.UDFUISectionId = us.UDFUISectionId ")
						sbBuilder.Append("INNER JOIN UDFUIFormat uf WITH (NOLOCK) ON us.UDFUIFormatId = uf.UDFUIFormatId ")
						sbBuilder.Append("WHERE u.Entity=? AND u.SectionId=? ")
					Else
						sbBuilder.Append("SELECT uf.UDFUIFormatId,uf.UIFormatName, CASE WHEN (uf.PageContentId IS NULL) THEN uf.UIFormatName ELSE ")
						sbBuilder.Append(FormatCap)
						sbBuilder.Append("pc1.PageContentId = uf.PageContentId AND pc1.Language = ?) END as FormatCaption, ")
						sbBuilder.Append("us.UDFUISectionId, us.UISectionName, ")
						sbBuilder.Append("CASE WHEN (us.PageContentId IS NULL) THEN us.UISectionName ELSE ")
						sbBuilder.Append(UIFormcap)
						sbBuilder.Append("pc2.PageContentId = us.PageContentId AND pc2.Language = ?) END as UISectionCaption, ")
						sbBuilder.Append("u.SectionId, u.SectionName, CASE WHEN (u.PageContentId IS NULL OR u.bCustomCaption=1) THEN u.SectionName ELSE ")
						sbBuilder.Append(SectCap)
						sbBuilder.Append("pc3.PageContentId = u.PageContentId AND pc3.Language = ?) END As SectionCaption, ")
						sbBuilder.Append("u.SectionOrder, u.SectionLayoutStyle, u.bCustomCaption")
						sbBuilder.Append(", uf.PageContentId As UdfUIPageContent, us.PageContentId As UISectpageContent, u.PageContentId As GroupPageContent ")
						sbBuilder.Append("FROM UDFSection u  WITH (NOLOCK) INNER JOIN UDFUISection us WITH (NOLOCK) ON u.UDFUISectionId = us.UDFUISectionId ")
						sbBuilder.Append("INNER JOIN UDFUIFormat uf WITH (NOLOCK) ON us.UDFUIFormatId = uf.UDFUIFormatId WHERE u.Entity=? ")
					End If
					' The "?" placeholders bind by position, so these adds must match the SQL
					' order: three languages, the entity, the section id in details mode, then the
					' optional UI section and format ids appended below.
					dbParams.Add(New CPDBParameter("@P1", DbType.String, msLangId))
					dbParams.Add(New CPDBParameter("@P2", DbType.String, msLangId))
					dbParams.Add(New CPDBParameter("@P3", DbType.String, msLangId))
					dbParams.Add(New CPDBParameter("@P4", DbType.String, msEntity))
					If bShowDetailsInfo Then
						dbParams.Add(New CPDBParameter("@P5", DbType.Guid, Utility.GetGUID(msSectionId)))
					End If

					' With both ids set, rows are limited to that UI section within that format;
					' with only the format id, to that format. An empty format id adds no filter.
					If msUDFSectionId.Length > 0 AndAlso msFormatId.Length > 0 Then
						sbBuilder.Append("AND us.UDFUISectionId = ? AND uf.UDFUIFormatId = ? ")
						' New Guid throws on text that is not a GUID, and the catch below rewraps
						' that exception.
						dbParams.Add(New CPDBParameter("@P6", DbType.Guid, New Guid(msUDFSectionId)))
						dbParams.Add(New CPDBParameter("@P7", DbType.Guid, New Guid(msFormatId)))
					ElseIf msFormatId.Length > 0 Then
						sbBuilder.Append("AND uf.UDFUIFormatId = ? ")
						dbParams.Add(New CPDBParameter("@P6", DbType.Guid, New Guid(msFormatId)))
					End If
					sbBuilder.Append(" ORDER BY UIFormatName, UISectionName, SectionOrder ASC")

					dsResults = dbAccess.ExecuteDataSet(sbBuilder.ToString(), dbParams, CommandType.Text, MissingSchemaAction.Add, CommandTimeout)

				Catch ex As Exception
					Throw New Exception(ex.Message, ex)
				Finally
					'clean up
					If Not dsResults Is Nothing Then
						dsResults.Dispose()
					End If

					If Not dbAccess Is Nothing Then
						dbAccess.ReleaseObjects()
					End If
					dbParams = Nothing
					sbBuilder = Nothing
				End Try
			End If

			' Returning a copy keeps the result usable after the Finally block disposes dsResults.
			Return dsResults.Copy
		End Function

		''' <summary>
		'''     Gets Code/Text fields of a given entity type that are used/no-used in the current Section.
		''' </summary>
		''' <param name="bUsedInSection">True - return fields used in current Section; False - return fields not used in this Section.</param>
		''' <returns>A DataSet instance.</returns>
		Private Function DAGetSectionFields(ByVal bUsedInSection As Boolean, ByVal sFormatId As String) As DataSet
			Dim dbAccess As DBAccess = New DBAccess
			Dim dbParams As ArrayList = New ArrayList
			Dim dsResults As New DataSet
			Dim strCommandText As String = String.Empty

			Try
				' GetCodeQuery adds its parameters to dbParams through its ByRef argument, so the
				' list must be passed in empty.
				strCommandText = GetCodeQuery(msEntity, msLangId, bUsedInSection, sFormatId, dbParams)
				dsResults = dbAccess.ExecuteDataSet(strCommandText, dbParams, CommandType.Text, MissingSchemaAction.Add, CommandTimeout)
				Return dsResults.Copy
			Catch ex As Exception
				Throw New Exception(ex.Message, ex)
			Finally
				'clean up
				If Not dsResults Is Nothing Then
					dsResults.Dispose()
				End If
				If Not dbAccess Is Nothing Then
					dbAccess.ReleaseObjects()
				End If
				dsResults = Nothing
				strCommandText = Nothing
			End Try
		End Function

		''' <summary>
		''' Builds the query for the code/text fields of an entity: bUsedInSection True selects
		''' fields placed in msSectionId, False selects fields in the available list for sFormatid;
		''' parameters are added to oParaList in placeholder order.
		''' </summary>
		Private Function GetCodeQuery(ByVal sCodeType As String, ByVal sLanguage As String, ByVal bUsedInSection As Boolean, ByVal sFormatid As String, ByRef oParaList As ArrayList) As String

			Dim strCommandText As String = String.Empty
			Dim strCodeTitleFilter As String = String.Empty
			Dim strSQL As String = String.Empty
			Dim sb As New StringBuilder
			Dim strCodeEntity As String = String.Empty
			Dim strSection As String = String.Empty
			'set entity id
			strCodeEntity = IIf(bUsedInSection, msSectionId, NullId)

			'what kind of code entity is it
			If sCodeType = "StaffingRequest" Then
				' StaffingRequest reuses the Requisition title definitions.
				sCodeType = "Requisition"
			End If
			'it sets a different filter based on the code type
			Select Case sCodeType
				' Each entity maps to its Code and Text title definition types; an entity not
				' listed gets a filter on an empty type.
				Case "Customer"
					strCodeTitleFilter = "tdf.TitleDefinitionType IN ('CustomerCode', 'CustomerText') "
				Case "Opportunity"
					strCodeTitleFilter = "tdf.TitleDefinitionType IN ('OpportunityCode', 'OpportunityText') "
				Case "Product"
					strCodeTitleFilter = "tdf.TitleDefinitionType IN ('ProductCode', 'ProductText') "
				Case "Project"
					strCodeTitleFilter = "tdf.TitleDefinitionType IN ('ProjectCode', 'ProjectText') "
				Case "Request"
					strCodeTitleFilter = "tdf.TitleDefinitionType IN ('RequestCode', 'RequestText') "
				Case "Resource"
					strCodeTitleFilter = "tdf.TitleDefinitionType IN ('ResourceCode', 'ResourceText') "
				Case "Task"
					strCodeTitleFilter = "tdf.TitleDefinitionType IN ('TaskCode', 'TaskText') "
				Case "Engagement"
					' Engagement fields are read from Cpmetadata by field prefix instead of
					' through TitleDefinition.
					strCodeTitleFilter = " cp.Entity='Engagement' AND (cp.field like 'Code%' or cp.field like 'Text%') "
				Case "Requisition", "StaffingRequest"
					strCodeTitleFilter = "tdf.TitleDefinitionType IN ('RequisitionCode', 'RequisitionText') "
				Case "ResourceRequest"
					strCodeTitleFilter = "tdf.TitleDefinitionType IN ('ResourceRequestCode', 'ResourceRequestText') "
				Case "FundingSource"
					strCodeTitleFilter = "tdf.TitleDefinitionType IN ('FundingSourceCode', 'FundingSourceText') "
				Case "Expense"
					strCodeTitleFilter = "tdf.TitleDefinitionType IN ('ExpenseCode', 'ExpenseText') "
				Case "ExpenseReport"
					strCodeTitleFilter = "tdf.TitleDefinitionType IN ('ExpenseReportCode', 'ExpenseReportText') "
				Case "BudgetExpense"
					strCodeTitleFilter = "tdf.TitleDefinitionType IN ('BudgetExpenseCode', 'BudgetExpenseText') "
				Case "BudgetProduct"
					strCodeTitleFilter = "tdf.TitleDefinitionType IN ('BudgetProductCode', 'BudgetProductText') "
				Case "BudgetService"
					strCodeTitleFilter = "tdf.TitleDefinitionType IN ('BudgetServiceCode', 'BudgetServiceText') "
				Case "BudgetFixedFee"
					strCodeTitleFilter = "tdf.TitleDefinitionType IN ('BudgetFixedFeeCode', 'BudgetFixedFeeText') "
				Case "Budget"
					strCodeTitleFilter = "tdf.TitleDefinitionType IN ('BudgetCode', 'BudgetText') "
				Case Else
					strCodeTitleFilter = "tdf.TitleDefinitionType = '' "
			End Select
			'get the code entities and the section id based on used by section
			If sCodeType = "Engagement" Then
				If bUsedInSection Then

					' The format id is written into the SQL as a literal with single quotes
					' doubled; Engagement joins UDFLayout on entity only here, and the field match
					' is added by the section filter below.
					sb.Append("SELECT cp.Field, cp.Entity, '" & Replace(sFormatid, "'", "''") & "' As UDFUIFormatId,  cp.Entity + cp.Field As Caption, u.SectionId, u.SectionItemOrder, 0 As FreeFldOrder FROM Cpmetadata cp  WITH (NOLOCK) Left OUTER JOIN UDFLayout u ON u.Entity = cp.Entity WHERE ")
				Else
					' Available Engagement fields come back with SectionId NullId and item order
					' 0; FreeFldOrder carries the stored layout order for this format when a row
					' exists.
					sb.Append("SELECT cp.Field, cp.Entity, '" & Replace(sFormatid, "'", "''") & "' As UDFUIFormatId,  cp.Entity + cp.Field As Caption, '" & UDFSection.NullId & "' As SectionId, 0 As SectionItemOrder, u.SectionItemOrder As FreeFldOrder FROM Cpmetadata cp  WITH (NOLOCK) LEFT OUTER JOIN UDFLayout u ON cp.Entity = u.Entity And cp.Field = u.Field And u.udfuiformatid = ? WHERE ")
					oParaList.Add(New CPDBParameter("@P1", DbType.Guid, Utility.GetGUID(sFormatid), ParameterDirection.Input))
				End If
			Else
				' The caption comes from F_GetCaption with the language and ITD flag, falling back
				' to Entity+Field when it returns an empty string; fields without a layout row get
				' SectionId NullId, item order 0 and FreeFldOrder 0.
				strSQL = "SELECT" & vbTab & "cp.Field, cp.Entity, " & _
										"ISNULL(u.UDFUIFormatId, '" & Replace(sFormatid, "'", "''") & "') As UDFUIFormatId, " & _
										"CASE WHEN dbo.F_GetCaption(?, tdf.titledefinitiontype, tdf.item, ?)='' THEN cp.Entity+cp.Field ELSE dbo.F_GetCaption(?, tdf.titledefinitiontype, tdf.item, ?) " & _
										"END As Caption, " & _
										"ISNULL(u.SectionId,'" & UDFSection.NullId & "') as SectionId, ISNULL(u.SectionItemOrder,0) as SectionitemOrder, " & _
										"CASE WHEN u.SectionId IS Null THEN 0 ELSE 1 END As FreeFldOrder " & _
									"FROM TitleDefinition tdf  WITH (NOLOCK) " & _
										"INNER JOIN Cpmetadata cp WITH (NOLOCK) ON tdf.Item = cp.Entity + cp.Field " & _
										"INNER JOIN TitleDefinitionDescription TD  WITH (NOLOCK) ON tdf.TitleDefinitionType = TD.TitleDefinitionType AND tdf.Item = TD.Item " & _
										"LEFT OUTER JOIN UDFLayout u ON tdf.Item = u.Entity + u.Field AND u.UDFUIFormatId = ? " & _
									"WHERE "

				' The parameters fill the two F_GetCaption calls (language, ITD, language, ITD)
				' and then the UDFLayout join's format id; the section filter takes the next
				' position.
				oParaList.Add(New CPDBParameter("@P1", DbType.String, sLanguage, ParameterDirection.Input))
				oParaList.Add(New CPDBParameter("@P2", DbType.Boolean, mbITD, ParameterDirection.Input))
				oParaList.Add(New CPDBParameter("@P3", DbType.String, sLanguage, ParameterDirection.Input))
				oParaList.Add(New CPDBParameter("@P4", DbType.Boolean, mbITD, ParameterDirection.Input))
				oParaList.Add(New CPDBParameter("@P5", DbType.Guid, Utility.GetGUID(sFormatid), ParameterDirection.Input))
				sb.Append(strSQL)
			End If

			'put in the section filter
			If sCodeType = "Engagement" Then
				If bUsedInSection Then
					strSection = msSectionId
					strCommandText = "AND U.Entity IS NOT NULL and U.SectionId=? AND u.Field = cp.Field ORDER BY FreeFldOrder, SectionItemOrder"
				Else
					strSection = NullId
					' Hides any field that has a layout row in a real section of this format, so a
					' field placed in one section does not also show as available.
					strCommandText = "AND cp.field NOT IN (SELECT field FROM UDFLayout WHERE SectionId <> '" & UDFSection.NullId & "' AND UDFUIFormatid = ?) ORDER BY FreeFldOrder, SectionItemOrder, Field"
				End If
			Else
				If bUsedInSection Then
					strSection = msSectionId
					strCommandText = "AND U.Entity IS NOT NULL and U.SectionId=? ORDER BY FreeFldOrder, SectionItemOrder"
				Else
					strSection = NullId
					' Keeps fields with no layout row for this format and fields stored with
					' SectionId NullId; with FreeFldOrder, rows with no layout come first, then
					' the stored available order, then field name.
					strCommandText = "AND (U.Entity IS NULL OR U.SectionId=?) ORDER BY FreeFldOrder, SectionItemOrder, Field"
				End If
			End If
			sb.Append(strCodeTitleFilter)
			sb.Append(strCommandText)

			If sCodeType = "Engagement" Then
				If Not bUsedInSection Then
					' For available Engagement fields, the format id fills the NOT IN subquery
					' after the format id already bound in the join.
					oParaList.Add(New CPDBParameter("@P2", DbType.Guid, Utility.GetGUID(sFormatid), ParameterDirection.Input))
				Else
					oParaList.Add(New CPDBParameter("@P1", DbType.Guid, Utility.GetGUID(strSection), ParameterDirection.Input))
				End If
			Else
				' The section id here is msSectionId for used fields and NullId for available
				' fields.
				oParaList.Add(New CPDBParameter("@P6", DbType.Guid, Utility.GetGUID(strSection), ParameterDirection.Input))
			End If

			Return sb.ToString
		End Function

		''' <summary>
		'''     Saves(updates) the order of the sections into UDFSection
		''' </summary>
		''' <param name="htLists">List of section ids keyed by their order.</param>
		''' <returns>True if succeeded.</returns>
		Private Function DASaveSectionLists(ByVal htLists As Hashtable) As Boolean
			Dim dbAccess As DBAccess = New DBAccess
			Dim dbParams As ArrayList = Nothing
			Dim strCommandText As String = String.Empty

			Dim iEnu As IDictionaryEnumerator
			Dim bReturn As Boolean = False

			Try
				' One UPDATE runs per table entry, the key bound as the new order and the value as
				' the section id.
				strCommandText = "UPDATE UDFSection SET SectionOrder=? WHERE SectionId=?"

				iEnu = htLists.GetEnumerator()
				While iEnu.MoveNext()
					dbParams = New ArrayList
					dbParams.Add(New CPDBParameter("@SectionOrder", DbType.Int32, iEnu.Key))
					dbParams.Add(New CPDBParameter("@SectionId", DbType.Guid, Utility.GetGUID(CType(iEnu.Value, String))))
					dbAccess.ExecuteNonQuery(strCommandText, dbParams, CommandType.Text, CommandTimeout)
				End While
				bReturn = True

			Catch ex As Exception
				Throw New Exception(ex.Message, ex)
			Finally
				'clean up
				If Not dbAccess Is Nothing Then
					dbAccess.ReleaseObjects()
				End If
				dbParams = Nothing
				strCommandText = Nothing
			End Try

			Return bReturn
		End Function

		''' <summary>
		''' Replaces the layout of this section and the available list of the format: the rows of
		''' both are deleted, then every entry of hs and hsAvail is inserted again.
		''' </summary>
		Private Function DASaveSectionLayoutDetail(ByVal hs As Hashtable, ByVal hsAvail As Hashtable) As Boolean
			Dim dbAccess As DBAccess = New DBAccess
			Dim dbParams As ArrayList = Nothing
			Dim strCommandText As String = String.Empty

			Dim iEnu As IDictionaryEnumerator
			Dim bResult As Boolean = False

			Try
				'delete the previous existing layouts for the section
				strCommandText = "DELETE UDFLayout WHERE Entity=? And (SectionId=? OR SectionId=?) AND UDFUIFormatId = ?"
				dbParams = New ArrayList
				dbParams.Add(New CPDBParameter("@Entity", DbType.String, msEntity))
				dbParams.Add(New CPDBParameter("@SectionId", DbType.Guid, Utility.GetGUID(msSectionId)))
				dbParams.Add(New CPDBParameter("@SectionId1", DbType.Guid, Utility.GetGUID(NullId)))
				dbParams.Add(New CPDBParameter("@UDFUIFormatId", DbType.Guid, Utility.GetGUID(msFormatId)))
				dbAccess.ExecuteNonQuery(strCommandText, dbParams, CommandType.Text, CommandTimeout)

				'insert sectionItems to layout
				strCommandText = "INSERT UDFLayout(Entity,Field,SectionId,SectionItemOrder,UDFUIFormatId) VALUES(?,?,?,?,?)"

				iEnu = hs.GetEnumerator()
				While iEnu.MoveNext()
					dbParams = New ArrayList
					dbParams.Add(New CPDBParameter("@Entity", DbType.String, msEntity))
					dbParams.Add(New CPDBParameter("@Field", DbType.String, iEnu.Value))
					dbParams.Add(New CPDBParameter("@SectionId", DbType.Guid, Utility.GetGUID(msSectionId)))
					' The Hashtable key becomes SectionItemOrder, so the caller decides the order
					' and each order can appear once per table.
					dbParams.Add(New CPDBParameter("@SectionItemOrder", DbType.Int32, iEnu.Key))
					dbParams.Add(New CPDBParameter("@UDFUIFormatId", DbType.Guid, Utility.GetGUID(msFormatId)))

					dbAccess.ExecuteNonQuery(strCommandText, dbParams, CommandType.Text, CommandTimeout)
				End While
				strCommandText = "INSERT UDFLayout(Entity,Field,SectionId,SectionItemOrder,UDFUIFormatId) VALUES(?,?,?,?,?)"

				iEnu = hsAvail.GetEnumerator()
				While iEnu.MoveNext()
					dbParams = New ArrayList
					dbParams.Add(New CPDBParameter("@Entity", DbType.String, msEntity))
					dbParams.Add(New CPDBParameter("@Field", DbType.String, iEnu.Value))
					' Fields in hsAvail are stored with SectionId NullId, which marks them as
					' available.
					dbParams.Add(New CPDBParameter("@SectionId", DbType.Guid, Utility.GetGUID(NullId)))
					dbParams.Add(New CPDBParameter("@SectionItemOrder", DbType.Int32, iEnu.Key))
					dbParams.Add(New CPDBParameter("@UDFUIFormatId", DbType.Guid, Utility.GetGUID(msFormatId)))

					dbAccess.ExecuteNonQuery(strCommandText, dbParams, CommandType.Text, CommandTimeout)
				End While

				bResult = True
			Catch ex As Exception
				Throw New Exception(ex.Message, ex)
			Finally
				'clean up
				If Not dbAccess Is Nothing Then
					dbAccess.ReleaseObjects()
				End If
				dbParams = Nothing
				strCommandText = Nothing
			End Try


			Return bResult
		End Function

		''' <summary>
		'''     Saves(adds/updates/deletes) a Section into database.
		''' </summary>
		''' <param name="iAction">1: Update; 0: Add; 2: Delete</param>
		''' <returns>True if succeeded.</returns>
		Private Function DASaveSectionDetails(ByVal iAction As Integer) As Boolean
			' Add creates the section, Update changes everything but SectionOrder and Entity, and
			' Delete removes the section and its dependent rows.
			Dim dbAccess As DBAccess = New DBAccess
			Dim dbParams As ArrayList = Nothing
			Dim strCommandText As String = String.Empty
			Dim bReturn As Boolean = False

			Try
				Select Case iAction
					Case 0	'Add
						Dim newId As Guid = System.Guid.NewGuid()
						' The new id is stored before the insert so SaveSectionHeaderLinks, called
						' afterwards, writes links under the new section.
						msSectionId = newId.ToString
						strCommandText = "INSERT INTO UDFSection(SectionId,Entity,SectionName,SectionOrder,bCustomCaption, SectionLayoutStyle, PageContentId, UDFUISectionId, HeaderTxt, bShowHeader, HdrDispLines) " & _
										"VALUES(?,?,?,?,?,?,?,?,?,?,?)"
						dbParams = New ArrayList
						dbParams.Add(New CPDBParameter("@SectionId", DbType.Guid, newId))
						dbParams.Add(New CPDBParameter("@Entity", DbType.String, msEntity))
						dbParams.Add(New CPDBParameter("@SectionName", DbType.String, msSectionName))
						dbParams.Add(New CPDBParameter("@SectionOrder", DbType.Int32, miSectionOrder))
						dbParams.Add(New CPDBParameter("@bCustomCaption", DbType.Boolean, mbCustomCaption))
						dbParams.Add(New CPDBParameter("@SectionLayoutStyle", DbType.Boolean, mbSectionLayoutStyle))
						' IIf evaluates both branches, which is harmless here since both are plain
						' values; -1 turns into DBNull.
						dbParams.Add(New CPDBParameter("@PageContentId", DbType.Int32, IIf(miPageContentId = -1, DBNull.Value, miPageContentId)))
						dbParams.Add(New CPDBParameter("@UDFUISectionId", DbType.Guid, Utility.GetGUID(msUDFSectionId)))
						dbParams.Add(New CPDBParameter("@HeaderTxt", DbType.String, msHeaderText))
						dbParams.Add(New CPDBParameter("@bShowHeader", DbType.Boolean, mbShowHeader))
						dbParams.Add(New CPDBParameter("@HdrDispLines", DbType.Int32, miNumofLinesInHeader))

					Case 1	'Update (by SectionId)
						strCommandText = "UPDATE UDFSection SET SectionName =?, SectionLayoutStyle=?, PageContentId=?, bCustomCaption=? , UDFUISectionId=?, HeaderTxt=?, bShowHeader=?, HdrDispLines=? WHERE SectionId=?"

						dbParams = New ArrayList
						dbParams.Add(New CPDBParameter("@SectionName", DbType.String, msSectionName))
						dbParams.Add(New CPDBParameter("@SectionLayoutStyle", DbType.Boolean, mbSectionLayoutStyle))
						dbParams.Add(New CPDBParameter("@PageContentId", DbType.Int32, IIf(miPageContentId = -1, DBNull.Value, miPageContentId)))
						dbParams.Add(New CPDBParameter("@bCustomCaption", DbType.Boolean, mbCustomCaption))
						' An empty UDFSectionId is stored as null on update, while Add always
						' passes it through GetGUID.
						dbParams.Add(New CPDBParameter("@UDFUISectionId", DbType.Guid, IIf(msUDFSectionId.Length = 0, DBNull.Value, Utility.GetGUID(msUDFSectionId))))
						dbParams.Add(New CPDBParameter("@HeaderTxt", DbType.String, msHeaderText))
						dbParams.Add(New CPDBParameter("@bShowHeader", DbType.Boolean, mbShowHeader))
						dbParams.Add(New CPDBParameter("@HdrDispLines", DbType.Int32, miNumofLinesInHeader))
						dbParams.Add(New CPDBParameter("@SectionId", DbType.Guid, Utility.GetGUID(msSectionId)))

					Case 2	'Delete (by Entity, SectionId)
						'Delete the section record first
						strCommandText = "DELETE UDFSection WHERE Entity=? AND SectionId=?"
						dbParams = New ArrayList
						dbParams.Add(New CPDBParameter("@Entity", DbType.String, msEntity))
						dbParams.Add(New CPDBParameter("@SectionId", DbType.Guid, Utility.GetGUID(msSectionId)))
						dbAccess.ExecuteNonQuery(strCommandText, dbParams, CommandType.Text, CommandTimeout)

						'Update layout record
						strCommandText = "UPDATE UDFLayout SET SectionId = '" & UDFSection.NullId & "' , SectionItemOrder = (SELECT MAX(SectionItemOrder)+1 FROM UDFLayout WHERE Entity=? AND SectionId=? AND UDFUIFormatId = ?) WHERE Entity=? AND SectionId=? AND UDFUIFormatId = ?"
						dbParams = New ArrayList
						dbParams.Add(New CPDBParameter("@P1", DbType.String, msEntity))
						dbParams.Add(New CPDBParameter("@P2", DbType.Guid, Utility.GetGUID(msSectionId)))
						dbParams.Add(New CPDBParameter("@P3", DbType.Guid, Utility.GetGUID(msFormatId)))
						dbParams.Add(New CPDBParameter("@P4", DbType.String, msEntity))
						dbParams.Add(New CPDBParameter("@P5", DbType.Guid, Utility.GetGUID(msSectionId)))
						dbParams.Add(New CPDBParameter("@P6", DbType.Guid, Utility.GetGUID(msFormatId)))
						dbAccess.ExecuteNonQuery(strCommandText, dbParams, CommandType.Text, CommandTimeout)

						strCommandText = "DELETE FROM UDFSectionLinks WHERE SectionId = ?"
						dbParams.Clear()
						dbParams.Add(New CPDBParameter("@SectionId", DbType.Guid, Utility.GetGUID(msSectionId)))
						dbAccess.ExecuteNonQuery(strCommandText, dbParams, CommandType.Text, CommandTimeout)

						' Closes the gap left by the deleted section; for sections ordered 1 to 4
						' with 2 deleted, 3 and 4 become 2 and 3. miSectionOrder must hold the
						' deleted section's order (as GetSectionDetails loads it), otherwise every
						' section above that value shifts.
						strCommandText = "UPDATE UDFSection SET SectionOrder = SectionOrder - 1 WHERE Entity=? AND SectionOrder>? "

						dbParams = New ArrayList
						dbParams.Add(New CPDBParameter("@Entity", DbType.String, msEntity))
						dbParams.Add(New CPDBParameter("@SectionOrder", DbType.Int32, miSectionOrder))
						dbAccess.ExecuteNonQuery(strCommandText, dbParams, CommandType.Text, CommandTimeout)

						strCommandText = "DELETE FROM RequestTemplateUDFSections WHERE SectionId = ?"
						dbParams.Clear()
						dbParams.Add(New CPDBParameter("@SectionId", DbType.Guid, Utility.GetGUID(msSectionId)))
						dbAccess.ExecuteNonQuery(strCommandText, dbParams, CommandType.Text, CommandTimeout)
				End Select

				' For Add and Update this runs the statement built above; after Delete it runs the
				' last delete statement of that branch again with the same parameters.
				dbAccess.ExecuteNonQuery(strCommandText, dbParams, CommandType.Text, CommandTimeout)

				' Header links are written only for Add and Update, after the section row exists.
				If iAction = 0 OrElse iAction = 1 Then
					SaveSectionHeaderLinks()
				End If
				bReturn = True

			Catch ex As Exception
				Throw New Exception(ex.Message, ex)
			Finally
				'clean up
				If Not dbAccess Is Nothing Then
					dbAccess.ReleaseObjects()
				End If
				dbParams = Nothing
				strCommandText = Nothing
			End Try

			Return bReturn
		End Function

		Private Function SaveSectionHeaderLinks() As Boolean
			Dim blnResults As Boolean = False
			Dim strCommandText As String = String.Empty
			Dim dbParameters As New ArrayList
			Dim dbAccess As DBAccess = New DBAccess

			Try
				' With an empty link list the stored link rows are left as they are and True is
				' returned.
				If lstHeaderLinks.Count > 0 Then

					strCommandText = "DELETE FROM UDFSectionLinks WHERE SectionId = ?"
					dbParameters.Add(New CPDBParameter("@SectionId", DbType.Guid, Utility.GetGUID(msSectionId)))
					dbAccess.ExecuteNonQuery(strCommandText, dbParameters, CommandType.Text, CommandTimeout)

					dbParameters.Clear()
					' No column list is named, so the parameters are added in the order the
					' table's VALUES take them after the generated id: section, url, order, name.
					strCommandText = "INSERT INTO UDFSectionLinks Values(newId(), ?, ?, ?, ?)"
					Dim aText() As String
					For i As Integer = 0 To lstHeaderLinks.Count - 1
						' Each entry is split at '|' into the name before it and the url after it;
						' the list index becomes LinkOrder, counting from 0.
						aText = lstHeaderLinks.Item(i).ToString().Split("|"c)
						dbParameters.Add(New CPDBParameter("@SectionId", DbType.Guid, Utility.GetGUID(msSectionId)))
						dbParameters.Add(New CPDBParameter("@LinkURL", DbType.String, aText(1)))
						dbParameters.Add(New CPDBParameter("@LinkOrder", DbType.Int32, i))
						dbParameters.Add(New CPDBParameter("@LinkName", DbType.String, aText(0)))
						dbAccess.ExecuteNonQuery(strCommandText, dbParameters, CommandType.Text, CommandTimeout)
						' The list is cleared after each insert so every row binds exactly four
						' parameters.
						dbParameters.Clear()
					Next
					blnResults = True
				Else
					blnResults = True

				End If
				Return blnResults
			Catch ex As Exception
				blnResults = False
				Throw New Exception(ex.Message, ex)
			Finally
				dbAccess.ReleaseObjects()
				dbAccess = Nothing

			End Try

		End Function

		''' <summary>
		''' Reads the stored link rows for msSectionId and returns the DataSet as produced by
		''' DBAccess.
		''' </summary>
		Private Function DAGetSectionHeaderLinks(ByVal sSectionid As String) As DataSet
			Dim dsPageLinks As New DataSet
			Dim strCommandText As String = "SELECT SectionId, LinkURL, LinkOrder,LinkName FROM UDFSectionLinks WHERE SectionId = ?"
			Dim dbParameters As New ArrayList
			Dim dbAccess As New DBAccess
			Try
				' The section id bound here is msSectionId.
				dbParameters.Add(New CPDBParameter("@SectionId", DbType.Guid, Utility.GetGUID(msSectionId)))
				Dim dsSectionLinks As DataSet = dbAccess.ExecuteDataSet(strCommandText, dbParameters, CommandType.Text, CommandTimeout, 0)
				dbAccess.ReleaseObjects()
				Return dsSectionLinks

			Catch ex As Exception
				dbAccess.ReleaseObjects()
				Throw New Exception(ex.Message, ex)
			Finally
				dbParameters = Nothing
				strCommandText = String.Empty

			End Try
		End Function

		''' <summary>
		''' True only when the CompanyProfile app setting equals "ITD"; a missing setting becomes an
		''' empty string and gives False.
		''' </summary>
		Private Function GetITDFlag() As Boolean
			Dim sProfileType As String = String.Empty
			sProfileType = WebConfigurationManager.AppSettings("CompanyProfile")
			If sProfileType Is Nothing Then
				sProfileType = ""
			End If
			If sProfileType = "ITD" Then
				Return True
			Else
				Return False
			End If
		End Function

		''' <summary>
		''' Lists the format ids and names defined for the current entity.
		''' </summary>
		Private Function GetFormatIds() As DataSet
			Dim strCommand As String = String.Empty
			Dim oParams As ArrayList = Nothing
			Dim oDBAccess As New DBAccess

			strCommand = "SELECT UDFUIFormatId, UIFormatname FROM UDFUIFormat where Entity = ?"

			oParams = New ArrayList
			oParams.Add(New CPDBParameter("@Entity", DbType.String, msEntity))

			Dim ds As DataSet = New DataSet
			ds = oDBAccess.ExecuteDataSet(strCommand, oParams, CommandType.Text, MissingSchemaAction.Add, CommandTimeout)

			Return ds
		End Function

#End Region


	End Class

End Namespace
