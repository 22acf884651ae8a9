Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web
Imports Albezo.CommonServices
Imports Albezo.Controls.Search
Imports System.Xml
Imports System.Net
Imports ClosedXML.Excel
Imports Albezo.CommonServices.MemCache


Partial Public Class Tbl
	Inherits System.Web.UI.WebControls.Table


	''' <summary>
	''' Link a field to html object (e.g. Html hyperlink control)
	''' </summary>
	''' <param name="objHdCell">Use the fields from TblColumn object to create a hyperlink</param>
	''' <param name="dRow">Query data</param>
	''' <param name="strText">Text which will be displayed</param>
	''' <param name="oValue">Value</param>
	''' <param name="strFixedToolTip">Fixed tooltip in each link row</param>
	''' <param name="objTblCell">Table cell</param>
	Private Sub addLink(ByVal objHdCell As Object, ByVal dRow As Object, ByVal strText As String, _
		ByVal oValue As Object, ByVal strFixedToolTip As String, ByRef objTblCell As TblCell)
		Dim aHl As HtmlControls.HtmlAnchor
		Dim i As Integer
		Dim strParams As String = String.Empty


		If Me.RowColumns.Cells.Count > 0 Then
			If objHdCell.DisplayMode = TblCell.DisplayStyle.Hyperlink Then
				' The link is rendered only when no EnableLinkField is set, or when that
				' field's value in this row equals EqualTo, ignoring case. Otherwise the cell
				' shows plain text.
				If objHdCell.link.EnableLinkField.length = 0 OrElse String.Compare(dRow(objHdCell.link.EnableLinkField).ToString, CType(objHdCell.link.EqualTo, String), True) = 0 Then
					If strText.Length > 0 Then
						aHl = New HtmlControls.HtmlAnchor()
						Select Case objHdCell.link.Type
						Case TblColumn.LinkType.Url
							For i = 0 To objHdCell.link.Param.Count - 1
								' Builds "&name=value" pairs. For example, params Id=5 and
								' Mode=x give "&Id=5&Mode=x", and Substring(1) below drops the
								' leading "&".
								strParams = strParams + ("&" + objHdCell.link.Param(i).ParamName + "=")
								'convert the datarow data to string
								If dRow(objHdCell.link.Param(i).ParamField).GetType.Name = "Guid" Then
									strParams = strParams + Utility.FormatGuid(dRow(objHdCell.link.Param(i).ParamField))
								Else
									strParams = strParams + HttpUtility.UrlEncode(dRow(objHdCell.link.Param(i).ParamField).ToString)
								End If
							Next
							' The anchor never carries the target. The query string sits in
							' the cell's LP attribute for client script to read.
							aHl.HRef = "javascript:void(0)"
							' With no params, LP is still added, but empty.
							If String.Compare(strParams, String.Empty) = 0 Then
								objTblCell.Attributes.Add("LP", String.Empty)
							Else
								objTblCell.Attributes.Add("LP", strParams.Substring(1))
							End If
                           Case TblColumn.LinkType.Javascript
                               aHl.HRef = "javascript:" + objHdCell.link.URL
						Case TblColumn.LinkType.Click
							' Only the first param is used for a click link. Its value goes to
							' the cell's navId attribute.
							If objHdCell.link.Param.Count > 0 Then
								If dRow(objHdCell.link.Param(0).ParamField).GetType.Name = "Guid" Then
									strParams = Utility.FormatGuid(dRow(objHdCell.link.Param(0).ParamField))
								Else
									strParams = dRow(objHdCell.link.Param(0).ParamField).ToString
                                   End If
                               End If
                               aHl.HRef = "javascript:void(0)"

                               aHl.Attributes.Add("onclick", objHdCell.link.URL)

                               If String.Compare(strParams, String.Empty) = 0 Then
                                   objTblCell.Attributes.Add("navId", String.Empty)
                               Else
                                   objTblCell.Attributes.Add("navId", strParams)
                               End If
                           End Select

						aHl.InnerText = strText

						' AddAt(0) places the anchor before any controls already in the cell.
						objTblCell.Controls.AddAt(0, aHl)
					Else
						objTblCell.Text = strText
					End If
				Else
					objTblCell.Text = strText
				End If
				' CT holds the display text for every hyperlink column, whether or not a link
				' was rendered.
				objTblCell.Attributes.Item("CT") = strText
				objTblCell.CellValue = oValue
			Else
				objTblCell.CellValue = oValue		'cache value in each cell
				objTblCell.Text = strText
			End If
		Else
			objTblCell.CellValue = oValue
			objTblCell.Text = strText
		End If
		objTblCell.ToolTip = strFixedToolTip
	End Sub

	''' <summary>
	''' True means a row object with IsNull/Item; False means a reader-style object with
	''' IsDbNull/GetValue. The calls are late-bound, so a wrong flag fails at run time.
	''' </summary>
	Protected Function Tbl_IsDbNull(ByRef oData As Object, ByVal bFromDataset As Boolean, ByVal Index As Integer) As Boolean
		If bFromDataset = True Then
			Return CBool(oData.IsNull(Index))
           Else
               Return CBool(oData.IsDbNull(Index))
           End If
       End Function
       Protected Function GetDataValue(ByRef oData As Object, ByVal bFromDataset As Boolean, ByVal Index As Integer) As Object
		If bFromDataset = True Then
			Return oData.Item(Index)
           Else
               Return oData.GetValue(Index)
           End If
       End Function
       Protected Function GetDataValue(ByRef oData As Object, ByVal bFromDataset As Boolean, ByVal name As String) As Object
           If bFromDataset = True Then
               Return oData.Item(name)
           Else
               Return oData.GetValue(oData.GetOrdinal(name))
           End If
       End Function

       '/// <summary>
       '/// Through pervious read cookie, retrieve corresponding field for restoring table appearance
       '/// NOTICE: restore page maybe use one of them or all of them.
       '/// </summary>
       Private Sub RestoreTblAppearance()
		Dim bAddSucceed As Boolean = True

           ' ResetCK = "1" skips restoring, so the table keeps its initial appearance.
           If _bolEnableCookies AndAlso m_bolUsedRowColumns AndAlso Not ResetCK = "1" Then
               Dim objXmlDoc As New XmlDocument()
               Dim ResourceId As Guid

			Dim objServerCookie As Albezo.CommonServices.ServerCookie.ServerCookieEntity = Nothing

			' Rid takes precedence over ResourceId when it is set.
			If (IsNothing(Me.Rid)) Then
				ResourceId = New Guid(Me.ResourceId)
			Else
				ResourceId = New Guid(Me.Rid)
			End If

			objServerCookie = ServerCookie.ServerCookieEntity.GetCookie(ResourceId, Me.ID, CookieName, Nothing)

			' A Guid.Empty Rid means no settings are stored for this table and user.
			If Not objServerCookie.Rid.Equals(Guid.Empty) Then

				objXmlDoc.LoadXml(objServerCookie.XMLStr)
				_strCookiesXml = objXmlDoc.InnerXml

				ResizeCK = Me.GetCookie(objXmlDoc, "resize")
				HideCK = Me.GetCookie(objXmlDoc, "hide")
				SortCK = Me.GetCookie(objXmlDoc, "sort")
				ReorderCK = Me.GetCookie(objXmlDoc, "reorder")

				' If any column key is duplicated, nothing is restored.
				bAddSucceed = Me.AddCellToHtRowColumn()
				If bAddSucceed = True Then
					If _bolPersistColumnWidth AndAlso ResizeCK.Length > 0 Then ResizeColumnWidth(ResizeCK)
					If _bolPersistHideColumn AndAlso HideCK.Length > 0 Then HideColumn(HideCK)
					If _bolPersistSortOrder AndAlso SortCK.Length > 0 Then SortTbl(SortCK)
					' Column order is restored only when there are no header rows and no main
					' heading.
					If _bolPersistColumnOrder AndAlso ReorderCK.Length > 0 AndAlso Header.Rows.Count = 0 AndAlso Not MainHeading Then ReorderColumn(ReorderCK)
				End If
			End If
		End If
	End Sub

	''' <summary>
	''' Through follow cookies name to get the related Xml Node
	''' </summary>
	''' <param name="xmlDoc">Xml document</param>
	''' <param name="sNodeName">Node name</param>
	''' <returns>Node value</returns>
	Private Function GetCookie(ByVal xmlDoc As XmlDocument, ByVal sNodeName As String) As String
		If Me.IsCookiesExist(xmlDoc, sNodeName) Then
			' A missing node yields an empty string, and the Length checks above then skip
			' that setting.
			Return xmlDoc.DocumentElement.SelectSingleNode(sNodeName).InnerText
		Else
			Return String.Empty
		End If
	End Function

	''' <summary>
	''' Check whether the named Xml Node exists in xmlDoc
	''' </summary>
	''' <param name="xmlDoc">Xml document</param>
	''' <param name="sNodeName">Node name</param>
	''' <returns>Boolean</returns>
	Public Function IsCookiesExist(ByVal xmlDoc As XmlDocument, ByVal sNodeName As String) As Boolean
		' A root element with no children is treated as having no settings, without running
		' the query.
		If (xmlDoc.DocumentElement.ChildNodes.Count = 0) Then
			Return False
		Else
			Return Not xmlDoc.DocumentElement.SelectSingleNode(sNodeName) Is Nothing
		End If
	End Function

	''' <summary>
	''' Cookie name is unique and corresponding the value will keep the state of a table appearance
	''' After that it's corresponding to body
	'''		Note1: Currently changes only effect browser client window
	'''		Note2: Support reset to initial appearance
	'''		Note3: Support only resorting current page
	''' </summary>
	Private Sub RestoreTblAppearance(ByVal strResizeCK As String, ByVal strHideCK As String, ByVal strSortCK As String, ByVal strReorderCK As String)
		' This overload ignores the _bolPersist flags and applies every non-empty value it is
		' given.
		If _bolEnableCookies AndAlso m_bolUsedRowColumns AndAlso Not ResetCK = "1" Then
			If AddCellToHtRowColumn() Then
				If strResizeCK.Length > 0 Then ResizeColumnWidth(strResizeCK)
				If strHideCK.Length > 0 Then HideColumn(strHideCK)
				If strSortCK.Length > 0 Then SortTbl(strSortCK)
				If strReorderCK.Length > 0 Then ReorderColumn(strReorderCK)
			End If
		End If
	End Sub

	''' <summary>
	''' To prevent view state is disabled, if table doesn't have name then allocate the row index
	''' </summary>
	Private Sub AssignNameToColumn()
		Dim objTr As TblRow
		Dim intCellIdx As Integer

		If m_bolUsedRowColumns Then
			objTr = Me.RowColumns
		Else
			objTr = Me.Rows(m_intColRowIdx)
		End If

		For intCellIdx = 0 To objTr.Cells.Count - 1
			If String.Compare(CType(objTr.Cells(intCellIdx), TblCell).Name, String.Empty) = 0 Then
				' Unnamed cells are named by position. For example, the third cell becomes
				' "Col2".
				CType(objTr.Cells(intCellIdx), TblCell).Name = "Col" & intCellIdx.ToString
			End If
		Next
	End Sub

	''' <summary>
	''' The cell's name is column name in TblColumn
	''' </summary>
	Private Function AddCellToHtRowColumn() As Boolean
		Dim objTr As TblRow
		Dim intCellIdx As Integer, objCellRefer As CellRefer
		Dim bSuccess As Boolean = True

		If m_bolUsedRowColumns Then
			objTr = Me.RowColumns
		Else
			objTr = Me.Rows(m_intColRowIdx)
		End If

		For intCellIdx = 0 To objTr.Cells.Count - 1
			objCellRefer = New CellRefer

			'If the column name is duplicate then it will be ambiguous for identifying
			objCellRefer.intIdx = intCellIdx
			If String.Compare(CType(objTr.Cells(intCellIdx), TblCell).Name, String.Empty) = 0 Then
				' Unnamed cells are keyed by their index.
				objCellRefer.strKey = intCellIdx
			Else
				objCellRefer.strKey = CType(objTr.Cells(intCellIdx), TblCell).Name
			End If
			objCellRefer.objCell = CType(objTr.Cells(intCellIdx), TblCell)

			' The first duplicate stops the loop. Keys added before it stay in _htRowColumns.
			If _htRowColumns.ContainsKey(objCellRefer.strKey) Then
				bSuccess = False
				Exit For
			Else
				_htRowColumns.Add(objCellRefer.strKey, objCellRefer)
			End If
		Next

		Return (bSuccess)
	End Function

	Private Sub ResizeColumnWidth(ByVal strResizeCK As String)
		Dim aResizeCK As Array, aColumnWidth As Array
		Dim dWidth As Integer, unitType As System.Web.UI.WebControls.UnitType
		Dim idx As Integer
		' The expected format is "key=width" pairs separated by commas, for example
		' "Name=120px".
		aResizeCK = strResizeCK.Split(","c)
		For idx = 0 To aResizeCK.Length - 1
			aColumnWidth = aResizeCK(idx).split("=")
			' A pair without "=", or with a width that is not an integer, throws here before
			' the check below runs.
			dWidth = CInt(aColumnWidth(1).replace("px", "").replace("%", ""))
			' A "%" anywhere in the width selects Percentage; otherwise the unit is Pixel.
			unitType = CType(IIf(InStr(aColumnWidth(1), "%") = 0, System.Web.UI.WebControls.UnitType.Pixel, System.Web.UI.WebControls.UnitType.Percentage), System.Web.UI.WebControls.UnitType)
			If aColumnWidth(0).length > 0 AndAlso IsNumeric(aColumnWidth(1).replace("px", "").replace("%", "")) AndAlso _htRowColumns.ContainsKey(aColumnWidth(0)) Then
				_htRowColumns(aColumnWidth(0)).objCell.width = New Unit(dWidth, unitType)
			End If

		Next
	End Sub

	Private Sub HideColumn(ByVal strHideCK As String)
		Dim aHideCK As Array, objTblCell As Object
           Dim i As Integer
		aHideCK = strHideCK.Split(","c)
		For i = 0 To aHideCK.Length - 1
			' Keys that match no column are ignored.
			If _htRowColumns.ContainsKey(aHideCK(i)) Then
				objTblCell = _htRowColumns(aHideCK(i)).objCell
				Select Case objTblCell.DisplayColumn
					' NeverDisplay columns are left unchanged. Display and Hidden columns both
					' end up Hidden.
					Case TblCell.DisplayColumnStyle.NeverDisplay
					Case TblCell.DisplayColumnStyle.Hidden, TblCell.DisplayColumnStyle.Display
						objTblCell.DisplayColumn = TblCell.DisplayColumnStyle.Hidden
				End Select
			End If
		Next
	End Sub

   End Class
