' Shared helpers that a table control uses to read row values and to emit the HTML markup of its
' table. Each row is read through IsDbNull and GetDataValue, whose flag picks either IsNull/Item
' or IsDbNull/GetValue on a late-bound object. CreateTableHead writes the opening table tag, with
' client settings as custom attributes, and the thead. CreateTableFoot writes the summary tfoot.
' CheckSummary can switch the sum line off before these are built. Columns, column groups and row
' params arrive as Hashtables keyed by zero-based Int16 order and are used late-bound.
' CreateTableHead fills the checked-id table that GetAllCheckedIds later joins.
Imports Albezo.Controls.Search.Repository

Namespace CPTable
	Public Class CPTableUtility

        ''' <summary>
        ''' Calls IsNull when bFromDataset is set, otherwise IsDbNull, on the same zero-based column
        ''' index. Callers must pass the same flag here and to GetDataValue, so that both calls
        ''' address the same kind of row object.
        ''' </summary>
        Public Shared Function IsDbNull(ByRef oData As Object, ByVal bFromDataset As Boolean, ByVal Index As Integer) As Boolean
			If bFromDataset Then
				Return oData.IsNull(Index)
			Else
				Return oData.IsDbNull(Index)
			End If
		End Function

        ''' <summary>
        ''' Reads the cell through Item when bFromDataset is set, otherwise through GetValue. Check
        ''' IsDbNull first, because this returns the raw value, which may be DBNull.
        ''' </summary>
        Public Shared Function GetDataValue(ByRef oData As Object, ByVal bFromDataset As Boolean, ByVal Index As Integer) As Object
			If bFromDataset Then
				Return oData.Item(Index)
			Else
				Return oData.GetValue(Index)
			End If
		End Function

        ''' <summary>
        ''' Maps a SQL Server type name to a DbType. Any name not listed, such as "varchar" or
        ''' "nvarchar", falls through to DbType.String. "tinyint" maps to Int16, which matches how
        ''' ColumnTypeByte maps to Int16 in TableColumnTypeToSystemType.
        ''' </summary>
        Public Shared Function GetDBType(ByVal MyType As String) As DbType
			Select Case MyType
				Case "uniqueidentifier"
					Return DbType.Guid
				Case "datetime", "smalldatetime"
					Return DbType.DateTime
				Case "boolean"
					Return DbType.Boolean
				Case "bit"
					Return DbType.Boolean
				Case "int"
					Return DbType.Int32
				Case "smallint", "tinyint"
					Return DbType.Int16
				Case "money", "smallmoney"
					Return DbType.Decimal
				Case "float", "real"
					Return DbType.Double
				Case "numeric", "decimal"
					Return DbType.Decimal
				Case "bigint"
					Return DbType.Int64
				Case Else
					Return DbType.String
			End Select
        End Function

        ''' <summary>
        ''' Resolves each control column type to a CLR type by its full name. Byte widens to Int16,
        ''' Char becomes String, and Float becomes Double. Types with no case here, such as
        ''' ColumnProgressBar, ColumnStatusDot or ColumnVml, throw ArgumentException.
        ''' </summary>
        Public Shared Function TableColumnTypeToSystemType(ByVal TableColumnType As Table.ColumnDataType) As System.Type
            Select Case TableColumnType
                Case Table.ColumnDataType.ColumnTypeBoolean
					Return System.Type.GetType("System.Boolean")
                Case Table.ColumnDataType.ColumnTypeByte
					Return System.Type.GetType("System.Int16")
                Case Table.ColumnDataType.ColumnTypeChar
					Return System.Type.GetType("System.String")
                Case Table.ColumnDataType.ColumnTypeDateTime
					Return System.Type.GetType("System.DateTime")
				Case Table.ColumnDataType.ColumnTypeDecimal
					Return System.Type.GetType("System.Decimal")
                Case Table.ColumnDataType.ColumnTypeDouble
					Return System.Type.GetType("System.Double")
                Case Table.ColumnDataType.ColumnTypeFloat
					Return System.Type.GetType("System.Double")
                Case Table.ColumnDataType.ColumnTypeGuid
					Return System.Type.GetType("System.Guid")
                Case Table.ColumnDataType.ColumnTypeInt16
					Return System.Type.GetType("System.Int16")
                Case Table.ColumnDataType.ColumnTypeInt32
					Return System.Type.GetType("System.Int32")
                Case Table.ColumnDataType.ColumnTypeInt64
					Return System.Type.GetType("System.Int64")
                Case Table.ColumnDataType.ColumnTypeString
					Return System.Type.GetType("System.String")
				Case Else
					Throw New ArgumentException("Unkonw table control column type.")
			End Select
        End Function

        ''' <summary>
        ''' Every argument is ByRef and is changed in place for the caller. A blank title or action
        ''' becomes a non-breaking space so the cell still has content. The display rule is
        ''' appended, not replaced, so each call adds another declaration to the style. A Nothing
        ''' title or action throws on Trim.
        ''' </summary>
        Public Shared Sub SetTableTitleDisplay(ByRef _sTableTitle As String, ByRef _bDisplayTitle As Boolean, ByRef _sTableAction As String, ByRef _sTableTitleStyle As String)
			If _sTableTitle.Trim = "" Then
				_sTableTitle = "&nbsp;"
			End If
			If _sTableAction.Trim = "" Then
				_sTableAction = "&nbsp;"
			End If
			If _bDisplayTitle Then
				_sTableTitleStyle = _sTableTitleStyle + "display:block;"
			Else
				_sTableTitleStyle = _sTableTitleStyle + "display:none;"
			End If
		End Sub

        ''' <summary>
        ''' Returns a CSS cursor value that already ends in a semicolon, ready to append after
        ''' "cursor:". Any other enum value returns Nothing.
        ''' </summary>
        Public Shared Function GetMouseOverStyleString(ByVal ms As Table.CPTableMouseOverStyle) As String
			Select Case ms
				Case Table.CPTableMouseOverStyle.AutoStyle
					Return "auto;"
				Case Table.CPTableMouseOverStyle.DefaultStyle
					Return "default;"
				Case Table.CPTableMouseOverStyle.HandStyle
					Return "hand;"
				Case Else
					Return Nothing
			End Select
		End Function

        ''' <summary>
        ''' When a cell is null, this adds a zero of the column's own numeric type to the column's
        ''' running sum. It does so only when the sum line is allowed and the column's
        ''' TotalCalcuType is AutoCalcu. Guid, String, Boolean and other non-numeric types add
        ''' nothing.
        ''' </summary>
        Public Shared Sub AddNullValueToSum(ByVal ct As Table.ColumnDataType, ByVal oColumn As Object, ByVal _bAllowSumLine As Boolean)
			If _bAllowSumLine = False OrElse Not (oColumn.TotalCalcuType = Table.ColumnTotalCalcuType.AutoCalcu) Then
				Exit Sub
			End If
			Select Case ct
				Case Table.ColumnDataType.ColumnTypeGuid
				Case Table.ColumnDataType.ColumnTypeDecimal
					oColumn.AddToSum(CDec(0))
				Case Table.ColumnDataType.ColumnTypeDouble
					oColumn.AddToSum(CDbl(0))
				Case Table.ColumnDataType.ColumnTypeFloat
					oColumn.AddToSum(CDbl(0))
				Case Table.ColumnDataType.ColumnTypeInt16
					oColumn.AddToSum(CShort(0))
				Case Table.ColumnDataType.ColumnTypeInt32
					oColumn.AddToSum(CInt(0))
				Case Table.ColumnDataType.ColumnTypeInt64
					oColumn.AddToSum(CLng(0))
			End Select
		End Sub

        ''' <summary>
        ''' Returns a new Hashtable in which a fresh empty group sits at key 0 and the input groups
        ''' move to keys 1..n, with Order renumbered to match. For example, input keys 0 and 1
        ''' become output keys 1 and 2, behind the new group. An empty input is returned as the same
        ''' instance, without the empty group.
        ''' </summary>
        Public Shared Function AddOneColumnToGroupHeader(ByRef ColumnGroupType As Object, ByVal ColumnGroups As Hashtable) As Hashtable
			'添加一个空组到表头分组：Column Group
			Dim i As Int16 = 0
			Dim hsColumnGroups As Hashtable
			Dim ColumnGroup As Object
			If ColumnGroups.Count.Equals(0) Then
				Return ColumnGroups
			End If
			' The input is read with Int16 keys 0..Count-1. If its keys were boxed Integers
			' instead, ColumnGroups(i) would find nothing, because Hashtable matches keys by type
			' and value.
			hsColumnGroups = New Hashtable
			' ColumnGroupType is used only for its runtime type. That type needs a parameterless
			' constructor for Activator.CreateInstance to succeed.
			ColumnGroup = System.Activator.CreateInstance(ColumnGroupType.GetType)
			ColumnGroup.BorderBottom = False
			ColumnGroup.Columns = 0
			ColumnGroup.Order = i
			hsColumnGroups.Add(CType(i, Object), ColumnGroup)
			' The Order of each input group is overwritten to its new position, i + 1.
			For i = 0 To ColumnGroups.Count - 1
				ColumnGroup = ColumnGroups(i)
				ColumnGroup.Order = CShort(i + 1)
				hsColumnGroups.Add(CShort(i + 1), ColumnGroup)
			Next
			Return hsColumnGroups
		End Function


        ''' <summary>
        ''' Joins the stored values with ";" and then drops the trailing separator with
        ''' RemoveLastCharFromString. The output follows Hashtable enumeration order, not key order.
        ''' Every value must be a String, or the For Each conversion fails.
        ''' </summary>
        Public Shared Function GetAllCheckedIds(ByVal _ocheckedIds As Hashtable) As String
			Dim sb As New System.Text.StringBuilder
			Dim sTemp As String = String.Empty
			sb = New System.Text.StringBuilder
			For Each sTemp In _ocheckedIds.Values
				sb.Append(sTemp)
				sb.Append(";")
			Next
			Return Albezo.CommonServices.Utility.RemoveLastCharFromString(sb.ToString)
		End Function

        ''' <summary>
        ''' Writes one TotalRow cell per column, in the same column order and leading subtable cell
        ''' that CreateTableHead uses. The cell shows the column's SummaryString, Sum or Avg
        ''' according to its SummaryLineType. The None type, and any type not listed, gives a space
        ''' or an empty cell.
        ''' </summary>
        Public Shared Function CreateTableFoot(ByVal _bEnableSubTable As Boolean, ByVal Columns As Hashtable) As String
			Dim sHtml As New System.Text.StringBuilder
			Dim i As Int16
			Dim oColumn As Object
			sHtml.Append("<tfoot>")
			sHtml.Append("<tr title='Total'>")
			If _bEnableSubTable Then
				'子表行
				sHtml.Append("<td class='TotalRow'>&nbsp;</td>")
			End If
			'画出其他的列
			For i = 0 To Columns.Count - 1
				' Columns are fetched by Int16 keys 0..Count-1, so a gap in the keys gives Nothing
				' and a late-bound failure on the next member access.
				oColumn = Columns(i)
				sHtml.Append("<td class='TotalRow' align='")
				sHtml.Append(oColumn.BodyAlign.ToString)
				sHtml.Append("'>")
				Select Case CType(oColumn.SummaryLineType, Table.SummaryLineType)
					Case Table.SummaryLineType.None
						sHtml.Append("&nbsp;")
					Case Table.SummaryLineType.FixedString
						'fixed string
						sHtml.Append(oColumn.SummaryString)
					Case Table.SummaryLineType.Sum
						sHtml.Append(oColumn.Sum)
					Case Table.SummaryLineType.Avg
						sHtml.Append(oColumn.Avg)
				End Select
				sHtml.Append("</td>")
			Next
			sHtml.Append("</tr>")
			sHtml.Append("</tfoot>")
			Return sHtml.ToString
		End Function

        ''' <summary>
        ''' Builds the opening table tag and the whole thead: an optional group row, the header row
        ''' and a spacer row. It also writes back through ByRef arguments. sTotalWidth is set only
        ''' when widths are in pixels, and _ocheckedIds gains the index of every column that has
        ''' PresentCheckedIdOnClient set.
        ''' </summary>
        Public Shared Function CreateTableHead(ByVal m_sHttpAcceptLanguage As String, ByVal _sJsSortBehavior As String, ByVal _sControlId As String, ByVal _iColumnWidthUnit As String, ByVal _bEnableSubTable As Boolean, ByVal _bDifferentSubTableForEachRow As Boolean, ByVal _bAllowColumnHeaderGroup As Boolean, ByVal _bAllowChart As Boolean, ByVal m_bAllowExportToExcel As Boolean, ByVal m_sExportAppPath As String, ByVal m_sCPTableCssPath As String, ByVal m_sBlankPage As String, ByVal _bColumnSortable As Boolean, ByVal _bColumnResizable As Boolean, ByVal _bColumnReorderable As Boolean, ByVal _bAllowSumLine As Boolean, ByVal _sChartURL As String, ByVal _sPlusIconURL As String, ByVal _sMinusIconURL As String, ByVal m_bShowSubtableHeader As Boolean, ByVal _iHeadType As Table.TableHeadType, ByRef _ocheckedIds As Hashtable, ByRef ColumnGroups As Hashtable, ByRef Columns As Hashtable, ByRef sTotalWidth As String) As String
			Dim sHtml As New System.Text.StringBuilder
			Dim i As Int16
			Dim oColumn, oColumnGroup As Object
			Dim iNumberOfColumnGroup As Int32
			Dim strColumns As String = String.Empty
			Dim strLangId As String = String.Empty
			Dim cpglobal As New Albezo.CommonServices.Globalization
			' The locale is set from the Accept-Language value before LangId is read. The "J" and
			' "K" ids later decide whether header cells get NOWRAP.
			cpglobal.CP_SetLocale(m_sHttpAcceptLanguage)
			strLangId = cpglobal.LangId
			sHtml.Append("<table cptable='1' style='behavior:url(")
			sHtml.Append(_sJsSortBehavior)
			sHtml.Append(")' ")
			sHtml.Append("cid='")
			sHtml.Append(_sControlId)
			sHtml.Append("' ")
			sHtml.Append(" columnwidthunit='")
			sHtml.Append(_iColumnWidthUnit.ToString)
			sHtml.Append("' ")
			' _iColumnWidthUnit holds the numeric unit code as text, and CDbl parses it for the
			' comparison, so a non-numeric value throws. Pixel mode sums the column widths: widths
			' 100, 150 and 50 give width='300px' and sTotalWidth "WIDTH:300px;".
			If CDbl(_iColumnWidthUnit) = Albezo.CommonServices.Globalization.CPColumnWidthUnit.WidthUnitPercent Then
				sHtml.Append(" width='100%' ")
			Else
				Dim iTotoalWidth As Integer = 0
				For i = 0 To Columns.Count - 1
					oColumn = Columns(i)
					iTotoalWidth += CInt(oColumn.Width)
				Next
				' Invariant culture keeps the width as plain digits whatever the thread culture
				' is.
				sTotalWidth = iTotoalWidth.ToString(System.Globalization.CultureInfo.InvariantCulture)
				sHtml.Append(" width='")
				sHtml.Append(sTotalWidth)
				sHtml.Append("px' ")
				sTotalWidth = "WIDTH:" & sTotalWidth & "px;"
			End If
			' differentsubtableforeachrow is written only when subtables are enabled. When they
			' are not, only subtable='0' appears.
			If _bEnableSubTable Then
				sHtml.Append(" subtable='1' differentsubtableforeachrow='")
				If _bDifferentSubTableForEachRow Then
					sHtml.Append("1' ")
				Else
					sHtml.Append("0' ")
				End If
			Else
				sHtml.Append(" subtable='0' ")
			End If
			sHtml.Append("allcolumnheadergroup='")
			If _bAllowColumnHeaderGroup Then
				sHtml.Append("1' ")
			Else
				sHtml.Append("0' ")
			End If
			sHtml.Append("allowChart='")
			If _bAllowChart Then
				sHtml.Append("1' ")
			Else
				sHtml.Append("0' ")
			End If
			sHtml.Append("allowExportToExcel='")
			If m_bAllowExportToExcel Then
				sHtml.Append("1' ")
			Else
				sHtml.Append("0' ")
			End If
			sHtml.Append("ExportAppUrl='")
			sHtml.Append(m_sExportAppPath)
			sHtml.Append("' ")
			sHtml.Append("ExportCssPath='")
			sHtml.Append(m_sCPTableCssPath)
			sHtml.Append("' ")
			sHtml.Append("BlankUrl='")
			sHtml.Append(m_sBlankPage)
			sHtml.Append("' ")
			sHtml.Append("columnsortable='")
			If _bColumnSortable Then
				sHtml.Append("1' ")
			Else
				sHtml.Append("0' ")
			End If
			sHtml.Append("columnresizable='")
			If _bColumnResizable Then
				sHtml.Append("1' ")
			Else
				sHtml.Append("0' ")
			End If
			sHtml.Append("columnreorderable='")
			If _bColumnReorderable Then
				sHtml.Append("1' ")
			Else
				sHtml.Append("0' ")
			End If
			' reorderhistory, columnwidthchanged and SortedColumn start empty or at 0 on every
			' render. Nothing in this method fills them.
			sHtml.Append(" reorderhistory='' ")
			sHtml.Append(" columnwidthchanged='0' ")
			sHtml.Append(" allowSumLine='")
			If _bAllowSumLine Then
				sHtml.Append("1")
			Else
				sHtml.Append("0")
			End If
			sHtml.Append("' ")
			''the current column to be sorted
			sHtml.Append(" SortedColumn='' ")
			''the path to get chart image
			sHtml.Append(" chartURL='")
			sHtml.Append(_sChartURL)
			sHtml.Append("'")
			'plus icon url
			sHtml.Append(" plusIconUrl='")
			sHtml.Append(_sPlusIconURL)
			sHtml.Append("'")
			'munus icon url
			sHtml.Append(" minusIconUrl='")
			sHtml.Append(_sMinusIconURL)
			sHtml.Append("'")
			sHtml.Append(" border='0' style='PADDING-LEFT: 2px;PADDING-TOP: 2px;PADDING-BOTTOM: 2px;  BORDER-BOTTOM: black 1px solid' cellpadding='0' cellspacing='0' width='100%'>")
			'画table头部
			sHtml.Append("<thead>")
			'画出表头的组
			If _bAllowColumnHeaderGroup Then
				' Each group cell spans its Columns count. Its columns attribute lists the running
				' zero-based column indexes it covers, wrapped in commas. Groups of 2 and 3
				' columns give ",0,1," and ",2,3,4,".
				sHtml.Append("<tr>")
				iNumberOfColumnGroup = 0
				For i = 0 To ColumnGroups.Count - 1
					oColumnGroup = ColumnGroups(i)
					sHtml.Append("<td colspan='")
					sHtml.Append(oColumnGroup.Columns.ToString)
					sHtml.Append("' align='")
					sHtml.Append(oColumnGroup.TitleAlign.ToString)
					sHtml.Append("' columns='")
					strColumns = ","
					Dim iInt As Integer
					For iInt = 0 To oColumnGroup.Columns - 1
						strColumns += iNumberOfColumnGroup.ToString + ","
						iNumberOfColumnGroup += 1
					Next
					sHtml.Append(strColumns)
					sHtml.Append("' inhidden='0' class='")
					' The first group takes the Left class and the last takes the Right class. A
					' single group is tested as the first and so gets Left. BorderBottom appends
					' "Underline", for example "rowHeadGroupRightUnderline".
					If i = 0 Then
						sHtml.Append("rowHeadGroupLeft")
					ElseIf i = ColumnGroups.Count - 1 Then
						sHtml.Append("rowHeadGroupRight")
					Else
						sHtml.Append("rowHeadGroup")
					End If
					If CBool(oColumnGroup.BorderBottom) Then
						sHtml.Append("Underline")
					End If
					sHtml.Append("'")
					' The group row adds NOWRAP only for "J", while column titles below also add
					' it for "K".
					If strLangId.Equals("J") Then
						sHtml.Append(" NOWRAP")
					End If
					sHtml.Append(">")
					If oColumnGroup.Title = "" Then
						sHtml.Append("&nbsp;")
					Else
						sHtml.Append(Albezo.CommonServices.Utility.ConvToHTML(CType(oColumnGroup.Title, String), True, False))
					End If
					sHtml.Append("</td>")
				Next
				sHtml.Append("</tr>")
			End If
			'画出表头
			sHtml.Append("<tr header='1' ")
			' FilteredList adds class uiText to the header row. FlatList, and any other value,
			' adds no class.
			Select Case _iHeadType
				Case Table.TableHeadType.FlatList
				Case Table.TableHeadType.FilteredList
					sHtml.Append(" class='uiText'")
			End Select
			sHtml.Append(">")
			' The extra leading cell occupies the expand column of subtable rows. The footer and
			' the spacer colspan both count it.
			If _bEnableSubTable Then
				'子表行
				If m_bShowSubtableHeader Then
					sHtml.Append("<td type='subtable' class='subtablerowHeadLeft' width='1%'")
				Else
					sHtml.Append("<td type='subtable' class='rowHeadLeft' width='1%'")
				End If
				sHtml.Append(">&nbsp;</td>")
			End If
			'画出其他的列
			For i = 0 To Columns.Count - 1
				oColumn = Columns(i)
				With oColumn
					sHtml.Append("<td")
					' The report link attributes are written only for non-plug-in columns with a
					' non-empty ReportColumnId. All other columns get an empty ReportColumnId.
					' ReportColumnId must not be Nothing, because Length is read on it.
					If Not oColumn.PlugInColumn Then
						If oColumn.ReportColumnId.Length > 0 Then
							sHtml.Append(" ReportLinkType='")
							sHtml.Append(oColumn.ColumnLinkType.ToString)
							sHtml.Append("' ReportColumnId='")
							sHtml.Append(oColumn.ReportColumnId)
							sHtml.Append("' ReportLinkIdName='")
							sHtml.Append(oColumn.ReportLinkIdName)
							sHtml.Append("' LinkToReportId='")
							sHtml.Append(oColumn.LinkToReportId)
							sHtml.Append("' LinkReportParameterColumnIds='")
							sHtml.Append(oColumn.LinkReportParameterColumnIds)
							sHtml.Append("' LinkReportRuntimeFilterIds='")
							sHtml.Append(oColumn.LinkReportRuntimeFilterIds)
							sHtml.Append("' LinkReportParameterSRuntimeFilterIds='")
							sHtml.Append(oColumn.LinkReportParameterSRuntimeFilterIds)
							sHtml.Append("' LinkReportParameterDRuntimeFilterIds='")
							sHtml.Append(oColumn.LinkReportParameterDRuntimeFilterIds)
							sHtml.Append("' ")
						Else
							sHtml.Append(" ReportColumnId='' ")
						End If
					Else
						sHtml.Append(" ReportColumnId='' ")
					End If
					sHtml.Append(" CrossTabIndex='")
					' Plug-in columns always report CrossTabIndex -1.
					If Not oColumn.PlugInColumn Then
						sHtml.Append(oColumn.CrossTabIndex.ToString)
					Else
						sHtml.Append("-1")
					End If
					sHtml.Append("' ")
					'add attribute "filter" for filter icon
					sHtml.Append(" filter='")
					sHtml.Append(oColumn.FilterType.ToString)
					sHtml.Append("' ")
					sHtml.Append(" allowfilter='")
					If CBool(oColumn.AllowFilter) Then
						sHtml.Append("1' ")
					Else
						sHtml.Append("0' ")
					End If
					' columnorder is the loop position, which is the Hashtable key, not a property
					' of the column.
					sHtml.Append(" columnorder='")
					sHtml.Append(i.ToString)
					sHtml.Append("' ")
					sHtml.Append(" suppressstatus='0' suppressible='")
					If CBool(oColumn.Suppressible) Then
						sHtml.Append("1' ")
					Else
						sHtml.Append("0' ")
					End If
					sHtml.Append("columnsortable='")
					If CBool(oColumn.ColumnSortable) Then
						sHtml.Append("1' ")
					Else
						sHtml.Append("0' ")
					End If
					sHtml.Append(" inhidden='0' hidden='")
					If CBool(oColumn.Hidden) Then
						sHtml.Append("1' ")
					Else
						sHtml.Append("0' ")
					End If
					sHtml.Append(" displaycheckall='")
					If CBool(oColumn.DisplayCheckAllMenu) Then
						sHtml.Append("1' ")
					Else
						sHtml.Append("0' ")
					End If
					If CBool(oColumn.CheckedOn1) Then
						sHtml.Append(" checkon1='1' ")
					Else
						sHtml.Append(" checkon1='0' ")
					End If
					sHtml.Append(" sumLineType='")
					sHtml.Append(oColumn.SummaryLineType.ToString)
					sHtml.Append("' ")
					sHtml.Append(" sumLineCalcuType='")
					sHtml.Append(oColumn.TotalCalcuType.ToString)
					sHtml.Append("' ")
					sHtml.Append(" numberAfterDecimal='")
					sHtml.Append(oColumn.NumDigitsAfterDecimal)
					sHtml.Append("' ")
					' Date, Number, progressbar, statusdot and vml are the only type values
					' written. Boolean, Byte, Char and String columns get an empty type=''.
					sHtml.Append(" type='")
					Select Case CType(oColumn.ColumnType, Table.ColumnDataType)
						Case Table.ColumnDataType.ColumnTypeDateTime
							sHtml.Append("Date")
						Case Table.ColumnDataType.ColumnTypeDecimal
							sHtml.Append("Number")
						Case Table.ColumnDataType.ColumnTypeDouble
							sHtml.Append("Number")
						Case Table.ColumnDataType.ColumnTypeFloat
							sHtml.Append("Number")
						Case Table.ColumnDataType.ColumnTypeInt16
							sHtml.Append("Number")
						Case Table.ColumnDataType.ColumnTypeInt32
							sHtml.Append("Number")
						Case Table.ColumnDataType.ColumnTypeInt64
							sHtml.Append("Number")
						Case Table.ColumnDataType.ColumnProgressBar
							sHtml.Append("progressbar")
						Case Table.ColumnDataType.ColumnStatusDot
							sHtml.Append("statusdot")
						Case Table.ColumnDataType.ColumnVml
							sHtml.Append("vml")
						Case Table.ColumnDataType.ColumnTypeBoolean
						Case Table.ColumnDataType.ColumnTypeByte
						Case Table.ColumnDataType.ColumnTypeChar
					End Select
					sHtml.Append("'")
					' The title is HTML-converted twice: once into the head attribute and once as
					' the cell body, further down.
					sHtml.Append(" head='")
					sHtml.Append(Albezo.CommonServices.Utility.ConvToHTML(CType(.Title, String), True, False))
					sHtml.Append("'")
					' NoWrap always suppresses wrapping. WordBreak breaks inside words. Default
					' suppresses wrapping only when LangId is "J" or "K".
					Select Case CType(.TitleWrap, IPlugInColumn.ColumnWrapType)
						Case IPlugInColumn.ColumnWrapType.NoWrap
							sHtml.Append(" NOWRAP")
						Case IPlugInColumn.ColumnWrapType.WordBreak
							sHtml.Append(" style='word-break:break-all;'")
						Case IPlugInColumn.ColumnWrapType.Default
							If strLangId.Equals("J") Or strLangId.Equals("K") Then
								sHtml.Append(" NOWRAP")
							End If
					End Select
					' For FlatList, the class is an optional "subtable" prefix followed by a
					' position suffix. The first column gets rowHead rather than rowHeadLeft when
					' a subtable cell already holds the left edge. With the prefix, three columns
					' and no subtable, the classes are "subtablerowHeadLeft", "subtablerowHead"
					' and "subtablerowHeadRight". A single column takes the first-column branch.
					sHtml.Append(" class='")
					Select Case _iHeadType
						Case Table.TableHeadType.FlatList
							If m_bShowSubtableHeader Then
								sHtml.Append("subtable")
							End If
							If i = 0 Then
								If _bEnableSubTable Then
									sHtml.Append("rowHead")
								Else
									sHtml.Append("rowHeadLeft")
								End If
							ElseIf i = Columns.Count - 1 Then
								sHtml.Append("rowHeadRight")
							Else
								sHtml.Append("rowHead")
							End If
						Case Table.TableHeadType.FilteredList
							sHtml.Append("subTable")
					End Select
					sHtml.Append("' width='")
					sHtml.Append(.Width.ToString)
					' Adds % or px after the width for the matching unit code. Any other code
					' leaves the width without a unit.
					Select Case _iColumnWidthUnit
						Case Albezo.CommonServices.Globalization.CPColumnWidthUnit.WidthUnitPercent
							sHtml.Append("%")
						Case Albezo.CommonServices.Globalization.CPColumnWidthUnit.WidthUnitPixel
							sHtml.Append("px")
					End Select
					sHtml.Append("' align='")
					sHtml.Append(.TitleAlign.ToString)

					sHtml.Append("' onmouseover='this.style.color=""#003db2""' onmouseout='this.style.color=""#000000""'>")

					sHtml.Append(Albezo.CommonServices.Utility.ConvToHTML(CType(.Title, String), True, False))
					sHtml.Append("</td>")
					End With

					' Hashtable.Add throws if key i is already present, so the caller must pass a
					' table that does not already hold these column indexes.
					If CBool(oColumn.PresentCheckedIdOnClient) Then
						_ocheckedIds.Add(i, i.ToString)
					End If
			Next
			sHtml.Append("</tr>")
			' The spacer cell spans every header cell. Four columns with subtables enabled give
			' colspan='5'.
			sHtml.Append("<tr><td style='MARGIN-TOP: 0px; PADDING-TOP: 0px;MARGIN-LEFT: 0px; PADDING-RIGHT: 0px' colspan='")
			If _bEnableSubTable Then
				sHtml.Append(Columns.Count + 1)
			Else
				sHtml.Append(Columns.Count)
			End If
			sHtml.Append("'><div class='tableHeadBottom'></div></tr>")

			sHtml.Append("</thead>")
			Return sHtml.ToString

		End Function

		''' <summary>
		''' 把table row中的column convert to row中的attribute
		''' </summary>
		Public Shared Function ConvertParamDataToAttibute(ByVal Order As Int16, ByVal oData As Object, ByRef pid As String, ByVal bFromDataset As Boolean, ByRef RowParams As Hashtable) As String
			' RowParams is looked up by Order. The attribute is named "pid" for the primary id and
			' takes the param's Name otherwise. The data column read is SqlIndex unless that is
			' -1: Order 2 with SqlIndex 5 reads column 5. A null cell gives an empty value plus a
			' bare flag attribute, such as pid='' pid_NULL.
			Dim _oRowParam As Object = RowParams(Order)
			Dim sb As New System.Text.StringBuilder
			Dim sValue As String = String.Empty
			Dim oValue As Object
			Dim bIsDbNull As Boolean
			If _oRowParam.PrimaryId Then
				sb.Append(" pid")
			Else
				sb.Append(" " + _oRowParam.Name)
			End If
			sb.Append("='")

			If Not _oRowParam.SqlIndex.Equals(-1) Then
				Order = _oRowParam.SqlIndex
			End If

			bIsDbNull = IsDbNull(oData, bFromDataset, Order)
			If Not bIsDbNull Then
				oValue = GetDataValue(oData, bFromDataset, Order)
				' Numbers are formatted with invariant culture, so 1234.5 stays "1234.5" under any
				' thread culture. Booleans become "1" or "0". Types with no case here leave the
				' value empty.
				Select Case CType(_oRowParam.Type, Table.ColumnDataType)
					Case Table.ColumnDataType.ColumnTypeBoolean
						If CType(oValue, Boolean) Then
							sValue = "1"
						Else
							sValue = "0"
						End If
					Case Table.ColumnDataType.ColumnTypeByte
						sValue = oValue.ToString
					Case Table.ColumnDataType.ColumnTypeChar
						sValue = Albezo.CommonServices.Utility.ConvToHTML(oValue.ToString, True, False)
					Case Table.ColumnDataType.ColumnTypeDateTime
						' The millisecond count is appended after a space without padding, so 45
						' ms adds " 45".
						sValue = Albezo.CommonServices.Utility.CPFormatDatetime(CType(oValue, DateTime)) + " " + CType(oValue, DateTime).Millisecond.ToString(System.Globalization.CultureInfo.InvariantCulture)
					Case Table.ColumnDataType.ColumnTypeDecimal
						sValue = CType(oValue, Decimal).ToString(System.Globalization.CultureInfo.InvariantCulture)
					Case Table.ColumnDataType.ColumnTypeDouble
						sValue = CType(oValue, Double).ToString(System.Globalization.CultureInfo.InvariantCulture)
					Case Table.ColumnDataType.ColumnTypeFloat
						sValue = CType(oValue, Double).ToString(System.Globalization.CultureInfo.InvariantCulture)
					Case Table.ColumnDataType.ColumnTypeGuid
						sValue = Albezo.CommonServices.Utility.ConvertGUIDToStringForTreeview(oValue)
					Case Table.ColumnDataType.ColumnTypeInt16
						sValue = CType(oValue, Short).ToString(System.Globalization.CultureInfo.InvariantCulture)
					Case Table.ColumnDataType.ColumnTypeInt32
						sValue = CType(oValue, Integer).ToString(System.Globalization.CultureInfo.InvariantCulture)
					Case Table.ColumnDataType.ColumnTypeInt64
						sValue = CType(oValue, Long).ToString(System.Globalization.CultureInfo.InvariantCulture)
					Case Table.ColumnDataType.ColumnTypeString
						sValue = Albezo.CommonServices.Utility.ConvToHTML(CType(oValue, String), True, False)
				End Select
				sb.Append(sValue)
				' pid is written back only for a non-null primary id. On a null cell the caller's
				' pid keeps its previous value.
				If _oRowParam.PrimaryId Then
					'' save the primary id while process the params in row
					pid = sValue
				End If
			End If    'Not bIsDbNull then
			sb.Append("'")
			If bIsDbNull Then
				If _oRowParam.PrimaryId Then
					sb.Append(" pid_NULL")
				Else
					sb.Append(" " + _oRowParam.Name + "_NULL")
				End If
			End If
			Return sb.ToString
		End Function

		''' <summary>
		''' Check if the summary line can be displayed, if not, set the _bAllowSumLine False
		''' </summary>
        Public Shared Sub CheckSummary(ByRef _bAllowSumLine As Boolean, ByRef Columns As Hashtable)
			Dim i As Int16
			Dim oColumn As Object
			' This only ever clears the flag. It stays true when at least one column uses Sum or
			' Avg. Columns that use only None or FixedString turn the sum line off.
			If _bAllowSumLine Then
				Dim bFound As Boolean = False
				For i = 0 To Columns.Count - 1
					oColumn = Columns(i)
					Select Case CType(oColumn.SummaryLineType, Table.SummaryLineType)
						Case Table.SummaryLineType.Avg, Table.SummaryLineType.Sum
							bFound = True
							Exit For
					End Select
				Next
				If Not bFound Then
					_bAllowSumLine = False
				End If
			End If
		End Sub

		''' <summary>
		''' 执行用户定义的查询并把结果拼接成字符串
		''' </summary>
		Public Shared Function GetSubQueryResult(ByVal _sConnectionString As String, ByVal _sSubSQL As String, ByVal _sSubQueryParamName As String, ByVal _iSubQueryPidPos As Integer, ByVal _sSubQueryRowParamDelimiter As String, ByVal _sSubQueryRowParamName As String, ByVal oData As Object, ByVal bFromDataset As Boolean) As String
			' Runs the caller's SQL text with one Guid parameter, taken from this row's column at
			' _iSubQueryPidPos. It joins the first field of every result row into one HTML
			' attribute.
			Dim odbAccess As Albezo.CommonServices.DataAccess.DBAccess = Nothing
			Dim oParameters As New ArrayList
			Dim oReader As System.Data.IDataReader = Nothing
			Dim sb As New System.Text.StringBuilder
			Dim _sParamValues As String = String.Empty
			Try
				odbAccess = New Albezo.CommonServices.DataAccess.DBAccess(_sConnectionString, "SqlClient")
				oParameters.Add(New Albezo.CommonServices.DataAccess.CPDBParameter(_sSubQueryParamName, DbType.Guid, New Guid(Albezo.CommonServices.DataAccess.DBAccess.GetCPGuid(GetDataValue(oData, bFromDataset, _iSubQueryPidPos)))))
				' CommandBehavior.CloseConnection ties the connection's lifetime to the reader,
				' which the Finally block closes.
				oReader = odbAccess.ExecuteReader(_sSubSQL, oParameters, CommandType.Text, CommandBehavior.CloseConnection, 0)
				' Each first-field value is followed by the delimiter. Rows "A" and "B" with ";"
				' give "A;B;", which becomes name='A;B' after the trailing delimiter is removed
				' and the text is HTML-converted. No rows give name=''.
				While oReader.Read
					sb.Append(oReader.GetValue(0))
					sb.Append(_sSubQueryRowParamDelimiter)
				End While
				_sParamValues = sb.ToString
				If _sParamValues.Length > 0 Then
					Return " " + _sSubQueryRowParamName + "='" + Albezo.CommonServices.Utility.ConvToHTML(Albezo.CommonServices.Utility.RemoveLastCharFromString(_sParamValues), True, False) + "' "
				Else
					Return " " + _sSubQueryRowParamName + "='' "
				End If
			Catch ex As Exception
				' Any failure is rethrown as a plain Exception that carries the original message
				' and the original's InnerException.
				Throw New Exception(ex.Message, ex.InnerException)
			Finally
				' This cleanup runs on both success and failure, releasing the reader first and
				' the DBAccess object after it.
				If Not oReader Is Nothing Then
					oReader.Close()
					oReader.Dispose()
					oReader = Nothing
				End If
				If Not odbAccess Is Nothing Then
					odbAccess.ReleaseObjects()
					odbAccess = Nothing
				End If
				oParameters = Nothing
			End Try
		End Function

        ''' <summary>
        ''' Returns the full month name in the current thread culture; 3 gives "March" under en-US.
        ''' The year and day are fixed only to build a valid date. Months outside 1..12 throw
        ''' ArgumentOutOfRangeException.
        ''' </summary>
        Public Shared Function GetMonthString(ByVal iMonth As Integer) As String
			Dim dt As New DateTime(2000, iMonth, 1)
			Return dt.ToString("MMMM")
		End Function

        ''' <summary>
        ''' Scans the columns in Hashtable enumeration order and returns the first one whose
        ''' ReportObjectDataFieldId equals the argument, or Nothing if none does. When several
        ''' columns share an id, which one comes back depends on that enumeration order.
        ''' </summary>
        Public Shared Function GetColumnByObjectDataFieldId(ByVal ObjectDataFieldId As String, ByVal Columns As Hashtable) As Object
			For Each key As Object In Columns.Keys
				Dim o As Object = Columns(key)
				If o.ReportObjectDataFieldId = ObjectDataFieldId Then
					Return o
				End If
			Next
			Return Nothing
        End Function

    End Class
End Namespace
