' Renders one table body cell as HTML from a single row of data. ConvertColumnDataToString picks
' the column by its display order and hands plug-in columns to their own ToHTML. For other columns
' it opens a td tag with an optional tooltip, width, alignment, wrapping and cursor style, then
' calls GetFieldString with ForCell True. That call adds the cell's data attributes, the closing
' '>' and the formatted content. GetHoverString calls the same GetFieldString with ForCell False
' to build tooltip text from a field of the row, so that call never touches column totals or
' checked IDs. The flags _bDisplayHeader, _bSetWidthDone and _bAllowSumLine and the _ocheckedIds
' list are shared table state that these calls read or update.
Option Explicit On

Imports System.Text
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Albezo.CommonServices

Imports Albezo.Controls.Search

Namespace CPTable
	Partial Public Class Table
		Inherits WebControl
		Implements IWebControl

        'Added to determine the single setting of the width value for HTML tag <th> in GetHeaderString of Table.vb

		Private Function ConvertColumnDataToString(ByVal basepoint As Short, ByVal order As Short, ByVal oData As Object, ByVal pid As String, ByVal bFromDataset As Boolean, ByVal oCrossTabConditionRow As DataRow) As String
			' Because column is declared As Object, every member access on it below is late-bound
			' and resolved only at run time against whatever Columns(order) holds.
			Dim column As Object
            column = Columns(order)

			Dim iIndex As Integer = 0
            If column.SqlIndex.Equals(-1) Then
                iIndex = basepoint + order
            Else
                iIndex = column.SqlIndex
            End If

            ' A plug-in column writes its whole cell itself. It receives the width unit only under
            ' the same condition that makes ordinary cells write their own width: no header row is
            ' displayed and the width flag is not yet set.
            If column.PlugInColumn Then
                If Not _bDisplayHeader And Not _bSetWidthDone Then
                    Return column.ToHTML(oData, _iColumnWidthUnit)
                Else
                    Return column.ToHTML(oData)
                End If
            Else
				' Style declarations go into their own builder so that one style attribute is
				' written only when at least one declaration exists.
				Dim sb As StringBuilder = New StringBuilder
                Dim sStyle As StringBuilder = New StringBuilder

				sb.Append("<td")
                ' The tooltip is added only when the column has hover settings. Its text comes
                ' from GetHoverString and may be read from a different field of the same row than
                ' the one shown in the cell.
                If column.HoverParam IsNot Nothing Then
                    sb.Append(" title='")
                    sb.Append(GetHoverString(column, oData, bFromDataset, oCrossTabConditionRow))
                    sb.Append("'")
                End If

                ' When there is no header row and no width has been set, the cell carries the
                ' column width itself. The unit suffix follows _iColumnWidthUnit: Width 25 with
                ' Percentage gives width='25%', and with Pixel gives width='25px'. Any other unit
                ' writes the bare number.
                If Not _bDisplayHeader And Not _bSetWidthDone Then
                    sb.Append(" width='")
                    sb.Append(column.Width.ToString)
                    Select Case _iColumnWidthUnit
                        Case ColumnWidthUnitType.Percentage
                            sb.Append("%")
                        Case ColumnWidthUnitType.Pixel
                            sb.Append("px")
                    End Select
                    sb.Append("' ")
                End If

                sb.Append(" class='rUL' ")

                sb.Append("align='")
                ' BodyAlign is written through ToString, so the enum member's name becomes the
                ' align attribute's value.
                sb.Append(column.BodyAlign.ToString)
                sb.Append("'")

				'Wrap Text
                Select Case CType(column.ColumnWrap, IPlugInColumn.ColumnWrapType)
                    ' NoWrap is written as a bare attribute, while WordBreak goes into the style
                    ' builder. Any other wrap setting adds nothing.
                    Case IPlugInColumn.ColumnWrapType.NoWrap
                        sb.Append(" NOWRAP ")
                    Case IPlugInColumn.ColumnWrapType.WordBreak
                        sStyle.Append("word-break:break-all;") 'will wrap at character boundaries. 
                End Select

                ' AutoStyle leaves the cursor to the browser. Any other setting adds a CURSOR
                ' declaration, placed after a word-break declaration when both apply.
                If column.MouseOverStyle <> CPTableMouseOverStyle.AutoStyle Then
                    sStyle.Append("CURSOR:")
                    sStyle.Append(CPTableUtility.GetMouseOverStyleString(column.MouseOverStyle))
                End If

                If sStyle.Length > 0 Then
                    sb.Append("style='")
                    sb.Append(sStyle.ToString)
                    sb.Append("' ")
                End If

                ' ForCell True makes this call honour SqlIndex, feed the column totals and
                ' checked IDs, and write the cell's attributes and the '>' that closes the td tag.
                sb.Append(GetFieldString(True, basepoint, order, column, oData, pid, column.ColumnType, column.DisplayType, column.ColumnDateFormat, column.DisplayType, column.NumDigitsAfterDecimal, bFromDataset, oCrossTabConditionRow))
				' GetFieldString has already closed the opening tag and written the content, so
				' only the end tag remains to append.
				sb.Append("</td>")
				Return sb.ToString
			End If
		End Function

		''' <summary>
		''' The tooltip text depends on HoverStringType. It can be fixed text, the formatted value
		''' of field FieldNumber, or custom text merged with that value by
		''' ColumnHoverParam.GetDString. Because basepoint is passed as 0 and ForCell as False,
		''' FieldNumber is used directly as the data index and the column's SqlIndex is ignored. A
		''' HoverStringType not handled by the Select returns Nothing, and appending Nothing to the
		''' StringBuilder adds no text.
		''' </summary>
		Private Function GetHoverString(ByRef oColumn As Column, ByRef oData As Object, ByVal bFromDataset As Boolean, ByRef oCrossTabConditionRow As DataRow) As String
			Dim sHoverString As String = String.Empty
            Select Case oColumn.HoverParam.HoverStringType
                Case HoverStringType.CustomString_NoDataOfField
                    Return oColumn.HoverParam.HoverString
                Case HoverStringType.CustomString_WithDataOfField, HoverStringType.DataOfField
                    ' With UseColumnFormat set, the hover field is formatted with the column's own
                    ' data type, display type, date format and digit count. Otherwise the hover
                    ' parameters supply all four.
                    If oColumn.HoverParam.UseColumnFormat Then
                        sHoverString = GetFieldString(False, 0, oColumn.HoverParam.FieldNumber, oColumn, oData, "", oColumn.ColumnType, oColumn.DisplayType, oColumn.ColumnDateFormat, oColumn.DisplayType, oColumn.NumDigitsAfterDecimal, bFromDataset, oCrossTabConditionRow)
                    Else
                        sHoverString = GetFieldString(False, 0, oColumn.HoverParam.FieldNumber, oColumn, oData, "", oColumn.HoverParam.DataType, oColumn.HoverParam.DisplayType, oColumn.HoverParam.HoverDateFormat, oColumn.HoverParam.DisplayType, oColumn.HoverParam.NumDigitsAfterDecimal, bFromDataset, oCrossTabConditionRow)
                    End If

                    ' DataOfField returns the formatted value unchanged. The custom-with-data type
                    ' continues below, where the value is merged into HoverString.
                    If oColumn.HoverParam.HoverStringType = HoverStringType.DataOfField Then
                        Return sHoverString
                    Else
                        ' A null or blank field comes back as "&nbsp;". The tooltip is then left
                        ' empty instead of merging that placeholder into the custom text.
                        If sHoverString = "&nbsp;" Then
                            Return ""
                        Else
                            Return ColumnHoverParam.GetDString(oColumn.HoverParam.HoverString, sHoverString)
                        End If
                    End If
            End Select
		End Function

        ''' <summary>
        ''' This method formats one field and returns its HTML text. ct selects the conversion, and
        ''' displaytype selects the presentation for Boolean and Decimal values. ndad is the digit
        ''' count, where -1 means the column's NumbericFormatName is used instead. With ForCell
        ''' True, the result starts with td attribute text and a '&gt;', and numeric values are
        ''' added to the column total. With ForCell False, only the display text is returned.
        ''' </summary>
        Private Function GetFieldString(ByVal ForCell As Boolean, ByVal basepoint As Short, ByVal order As Short, ByRef oColumn As Column, ByRef oData As Object, ByVal pid As String, ByVal ct As ColumnDataType, ByVal dt As ColumnDisplayType, ByVal df As DateFormat, ByVal displaytype As ColumnDisplayType, ByVal ndad As Short, ByVal bFromDataset As Boolean, ByRef oCrossTabConditionRow As DataRow) As String
            Dim oGlob As Albezo.CommonServices.Globalization = New Albezo.CommonServices.Globalization
            Dim sb As StringBuilder = New StringBuilder
            Dim sOut As String = ""
            Dim iBool As Short
            Dim iInt As Integer
            Dim iBigInt As Long
            Dim dbDouble As Double
            Dim sDataValue As String = String.Empty
            Dim objTemp As Object
            Dim sFinal As String = String.Empty
            Dim sCurrentTag1 As String = String.Empty
            Dim sCurrentTag2 As String = String.Empty
            Dim sCurrentTag3 As String = String.Empty

            ' The data index is basepoint plus order; for example, basepoint 2 and order 3 read
            ' index 5. For a cell, a SqlIndex other than -1 replaces that index. Hover calls keep
            ' the plain sum, which there equals FieldNumber.
            Dim iIndex As Short = basepoint + order
            If ForCell Then
                If Not oColumn.SqlIndex.Equals(-1) Then
                    iIndex = oColumn.SqlIndex
                End If
            End If
            ' this method is a server side call, need to get the string based on the current thread's culture
            oGlob.CP_SetLocale(m_sHttpAcceptLanguage)

            ' A null field gets an empty cpvalue, a cpdisvalue of &nbsp; and nullvalue='1', and
            ' the cell shows &nbsp;. AddNullValueToSum is told about the null together with the
            ' sum-line flag, and no type-specific formatting runs.
            If CPTableUtility.IsDbNull(oData, bFromDataset, iIndex) Then
                sOut = sOut & " cpvalue='' cpdisvalue='&nbsp;' nullvalue='1'"
                sb.Append("&nbsp;")
                CPTableUtility.AddNullValueToSum(ct, oColumn, _bAllowSumLine)
            Else
                objTemp = CPTableUtility.GetDataValue(oData, bFromDataset, iIndex)

                Select Case ct
                    Case ColumnDataType.ColumnTypeBoolean
                        ' Checked means the value equals CheckedOn1, so a column can treat False
                        ' as its checked state. For example, with CheckedOn1 False, a False value
                        ' counts as checked and writes cpvalue='1'.
                        Dim bIsChecked As Boolean = CType(objTemp, Boolean) = oColumn.CheckedOn1
                        If bIsChecked Then
                            sOut = " cpvalue='1' "
                        Else
                            sOut = " cpvalue='0' "
                        End If

                        ' Only real cells with PresentCheckedIdOnClient record the row. Each
                        ' checked row appends a comma and the quoted pid to the list kept for this
                        ' column position, so rows A and B add ",'A','B'".
                        If ForCell And bIsChecked And oColumn.PresentCheckedIdOnClient Then
                            _ocheckedIds(order) = _ocheckedIds(order) + ",'" + pid + "'"
                        End If

                        Select Case displaytype
                            ' In Normal display, the checked state becomes the number 1 or 0 and
                            ' goes through the same formatting and summing path as Int16 values. A
                            ' column total therefore counts the checked rows.
                            Case ColumnDisplayType.Normal
                                If bIsChecked Then
                                    iBool = 1
                                Else
                                    iBool = 0
                                End If
                                ' The numeric format is chosen in the same order in every numeric
                                ' case below. A non-empty DisplayFormat wins; otherwise an ndad of
                                ' 0 or more fixes the digit count; otherwise the named numeric
                                ' format is used.
                                If oColumn.DisplayFormat.Length = 0 Then
                                    If ndad > -1 Then
                                        sFinal = Utility.CPFormatNumber(iBool, ndad)
                                    Else
                                        sFinal = Utility.CPFormatNumber(iBool, oColumn.NumbericFormatName)
                                    End If
                                Else
                                    sFinal = Utility.CPFormatNumber(iBool, oColumn.DisplayFormat, oColumn.DisplayFormatCulturalAware)
                                End If
                                sb.Append(sFinal)
                                sOut = sOut & " cpvalue='" & iBool.ToString(System.Globalization.CultureInfo.InvariantCulture) & "'"
                                ' Across the cases, display text is copied into cpdisvalue only
                                ' for Suppressible columns. Guid has no cpdisvalue at all, and
                                ' String always writes one.
                                If oColumn.Suppressible Then
                                    sOut = sOut & " cpdisvalue=""" & sFinal & """"
                                End If
                                ' All three conditions must hold before a value is added to the
                                ' total: the sum line is allowed, the column is AutoCalcu, and the
                                ' call renders a cell.
                                If _bAllowSumLine And oColumn.TotalCalcuType = ColumnTotalCalcuType.AutoCalcu Then
                                    If ForCell Then
                                        oColumn.AddToSum(iBool)
                                    End If
                                End If
                            ' A CheckBox renders an input element and writes no cpdisvalue.
                            ' LockCheckbox with a lookup column of -1 disables every box.
                            ' Otherwise a box is disabled only in rows whose lookup field converts
                            ' to True.
                            Case ColumnDisplayType.CheckBox
                                If bIsChecked Then
                                    sb.Append("<input type=checkbox checked")
                                Else
                                    sb.Append("<input type=checkbox")
                                End If
                                If oColumn.LockCheckbox Then
                                    If oColumn.LockCheckboxLookupColumn = -1 Then
                                        sb.Append(" disabled")
                                    Else
                                        If CType(CPTableUtility.GetDataValue(oData, bFromDataset, oColumn.LockCheckboxLookupColumn), Boolean) Then
                                            sb.Append(" disabled")
                                        End If
                                    End If
                                End If
                                sb.Append(">")
                            ' YesNo shows the table's m_sYes or m_sNo text in place of the raw
                            ' value.
                            Case ColumnDisplayType.YesNo
                                If bIsChecked Then
                                    sb.Append(m_sYes)
                                    If oColumn.Suppressible Then
                                        sOut = sOut & " cpdisvalue=""" & m_sYes & """"
                                    End If
                                Else
                                    sb.Append(m_sNo)
                                    If oColumn.Suppressible Then
                                        sOut = sOut & " cpdisvalue=""" & m_sNo & """"
                                    End If
                                End If
                            ' TrueFalse shows Boolean.ToString, so the cell reads "True" or
                            ' "False".
                            Case ColumnDisplayType.TrueFalse
                                sb.Append(bIsChecked.ToString)
                                If oColumn.Suppressible Then
                                    sOut = sOut & " cpdisvalue='" & bIsChecked.ToString & "'"
                                End If
                            ' CheckBoxIcon writes a style attribute that sets the webdings font,
                            ' colouring the glyph "a" green when checked and "r" red when not. The
                            ' cursor declaration is repeated here because this attribute carries
                            ' its own style.
                            Case ColumnDisplayType.CheckBoxIcon
                                If bIsChecked Then
                                    sOut = sOut & "style='font-family:webdings;color:green"
                                    If oColumn.MouseOverStyle <> CPTableMouseOverStyle.AutoStyle Then
                                        sOut = sOut & ";CURSOR:" & CPTableUtility.GetMouseOverStyleString(oColumn.MouseOverStyle)
                                    End If
                                    sOut = sOut & "'"
                                    sb.Append("a")
                                    If oColumn.Suppressible Then
                                        sOut = sOut & " cpdisvalue='a'"
                                    End If
                                Else
                                    sOut = sOut & "style='font-family:webdings;color:red"
                                    If oColumn.MouseOverStyle <> CPTableMouseOverStyle.AutoStyle Then
                                        sOut = sOut & ";CURSOR:" & CPTableUtility.GetMouseOverStyleString(oColumn.MouseOverStyle)
                                    End If
                                    sOut = sOut & "'"
                                    sb.Append("r")
                                    If oColumn.Suppressible Then
                                        sOut = sOut & " cpdisvalue='r'"
                                    End If
                                End If
                            ' CheckBoxIconForChecked matches CheckBoxIcon for checked rows. For an
                            ' unchecked row it writes the same red style but shows only &nbsp;.
                            Case ColumnDisplayType.CheckBoxIconForChecked
                                If bIsChecked Then
                                    sOut = sOut & "style='font-family:webdings;color:green"
                                    If oColumn.MouseOverStyle <> CPTableMouseOverStyle.AutoStyle Then
                                        sOut = sOut & ";CURSOR:" & CPTableUtility.GetMouseOverStyleString(oColumn.MouseOverStyle)
                                    End If
                                    sOut = sOut & "'"
                                    sb.Append("a")
                                    If oColumn.Suppressible Then
                                        sOut = sOut & " cpdisvalue='a'"
                                    End If
                                Else
                                    sOut = sOut & "style='font-family:webdings;color:red"
                                    If oColumn.MouseOverStyle <> CPTableMouseOverStyle.AutoStyle Then
                                        sOut = sOut & ";CURSOR:" & CPTableUtility.GetMouseOverStyleString(oColumn.MouseOverStyle)
                                    End If
                                    sOut = sOut & "'"
                                    sb.Append("&nbsp;")
                                    If oColumn.Suppressible Then
                                        sOut = sOut & " cpdisvalue='r'"
                                    End If
                                End If
                        End Select

                    ' A Byte is shown with its own ToString. No cpvalue is written and the value
                    ' is never summed.
                    Case ColumnDataType.ColumnTypeByte
                        sb.Append(objTemp.ToString)
                        If oColumn.Suppressible Then
                            sOut = sOut & " cpdisvalue=""" & objTemp.ToString & """"
                        End If

                    Case ColumnDataType.ColumnTypeChar
                        ' A single-space character is shown as &nbsp; so the cell keeps its
                        ' height.
                        If objTemp.ToString() = " " Then
                            sb.Append("&nbsp;")
                            If oColumn.Suppressible Then
                                sOut = sOut & " cpdisvalue='&nbsp;'"
                            End If
                        Else
                            sb.Append(objTemp.ToString)
                            If oColumn.Suppressible Then
                                sOut = sOut & " cpdisvalue=""" & objTemp.ToString & """"
                            End If
                        End If

                    Case ColumnDataType.ColumnTypeDateTime
                        ' With no DisplayFormat, the date is shown with FormatDateTime and the
                        ' named format df; otherwise the custom DisplayFormat is used. In both
                        ' branches cpvalue uses CPFormatDatetime with no format argument, so the
                        ' attribute has the same form whatever the display. Dates are never
                        ' summed.
                        If oColumn.DisplayFormat.Length = 0 Then
                            sb.Append(FormatDateTime(CType(objTemp, Date), df))
                            sOut = sOut & " cpvalue='" & Utility.CPFormatDatetime(CType(objTemp, Date)) & "'"
                            If oColumn.Suppressible Then
                                sOut = sOut & " cpdisvalue=""" & FormatDateTime(CType(objTemp, Date), df) & """"
                            End If
                        Else
                            sb.Append(Utility.CPFormatDatetime(CType(objTemp, Date), oColumn.DisplayFormat, oColumn.DisplayFormatCulturalAware))
                            sOut = sOut & " cpvalue='" & Utility.CPFormatDatetime(CType(objTemp, Date)) & "'"
                            If oColumn.Suppressible Then
                                sOut = sOut & " cpdisvalue=""" & Utility.CPFormatDatetime(CType(objTemp, Date), oColumn.DisplayFormat, oColumn.DisplayFormatCulturalAware) & """"
                            End If
                        End If

                    ' With no DisplayFormat, CurrencyFormat uses FormatCurrency, and any other
                    ' display type uses FormatNumber with ndad digits. FormatNumber treats -1 as
                    ' the culture's default digit count. cpvalue uses the invariant culture, so
                    ' 1234.5 is always written as '1234.5', even where the display uses a comma
                    ' separator.
                    Case ColumnDataType.ColumnTypeDecimal
                        If oColumn.DisplayFormat.Length = 0 Then
                            If displaytype = ColumnDisplayType.CurrencyFormat Then
                                sb.Append(FormatCurrency(CType(objTemp, Decimal)))
                                If oColumn.Suppressible Then
                                    sOut = sOut & " cpdisvalue=""" & FormatCurrency(CType(objTemp, Decimal)) & """"
                                End If
                            Else
                                sb.Append(FormatNumber(CType(objTemp, Decimal), ndad))
                                If oColumn.Suppressible Then
                                    sOut = sOut & " cpdisvalue=""" & FormatNumber(CType(objTemp, Decimal), ndad) & """"
                                End If
                            End If
                        Else
                            sb.Append(Utility.CPFormatNumber(CType(objTemp, Decimal), oColumn.DisplayFormat, oColumn.DisplayFormatCulturalAware))
                            If oColumn.Suppressible Then
                                sOut = sOut & " cpdisvalue=""" & Utility.CPFormatNumber(CType(objTemp, Decimal), oColumn.DisplayFormat, oColumn.DisplayFormatCulturalAware) & """"
                            End If
                        End If
                        sOut = sOut & " cpvalue='" & CType(objTemp, Decimal).ToString(System.Globalization.CultureInfo.InvariantCulture) & "'"
                        ' No need handle the up limit here, the lower number, the lower total sum, only handle the lower limit
                        If _bAllowSumLine And oColumn.TotalCalcuType = ColumnTotalCalcuType.AutoCalcu Then
                            If ForCell Then
                                oColumn.AddToSum(CType(objTemp, Decimal))
                            End If
                        End If

                    ' The Double display follows the shared format order. cpvalue is invariant, so
                    ' a value shown as "1.234,50" still carries cpvalue='1234.5'.
                    Case ColumnDataType.ColumnTypeDouble
                        dbDouble = CType(objTemp, Double)
                        If oColumn.DisplayFormat.Length = 0 Then
                            If ndad > -1 Then
                                sFinal = Utility.CPFormatNumber(dbDouble, ndad)
                            Else
                                sFinal = Utility.CPFormatNumber(dbDouble, oColumn.NumbericFormatName)
                            End If
                        Else
                            sFinal = Utility.CPFormatNumber(dbDouble, oColumn.DisplayFormat, oColumn.DisplayFormatCulturalAware)
                        End If
                        sb.Append(sFinal)
                        sOut = sOut & " cpvalue='" & dbDouble.ToString(System.Globalization.CultureInfo.InvariantCulture) & "'"
                        If oColumn.Suppressible Then
                            sOut = sOut & " cpdisvalue=""" & sFinal & """"
                        End If
                        If _bAllowSumLine And oColumn.TotalCalcuType = ColumnTotalCalcuType.AutoCalcu Then
                            If ForCell Then
                                oColumn.AddToSum(dbDouble)
                            End If
                        End If

                    ' A Float is converted to Double and then handled exactly like the Double
                    ' case, including the total.
                    Case ColumnDataType.ColumnTypeFloat
                        dbDouble = CType(objTemp, Double)
                        If oColumn.DisplayFormat.Length = 0 Then
                            If ndad > -1 Then
                                sFinal = Utility.CPFormatNumber(dbDouble, ndad)
                            Else
                                sFinal = Utility.CPFormatNumber(dbDouble, oColumn.NumbericFormatName)
                            End If
                        Else
                            sFinal = Utility.CPFormatNumber(dbDouble, oColumn.DisplayFormat, oColumn.DisplayFormatCulturalAware)
                        End If
                        sb.Append(sFinal)
                        sOut = sOut & " cpvalue='" & dbDouble.ToString(System.Globalization.CultureInfo.InvariantCulture) & "'"
                        If oColumn.Suppressible Then
                            sOut = sOut & " cpdisvalue=""" & sFinal & """"
                        End If
                        If _bAllowSumLine And oColumn.TotalCalcuType = ColumnTotalCalcuType.AutoCalcu Then
                            If ForCell Then
                                oColumn.AddToSum(dbDouble)
                            End If
                        End If

                    ' A Guid is shown with ToString only. It gets no cpvalue and no cpdisvalue,
                    ' even for Suppressible columns.
                    Case ColumnDataType.ColumnTypeGuid
                        sb.Append(objTemp.ToString)

                    ' The Int16 value is held in the Short variable iBool and then formatted and
                    ' summed like the other integers.
                    Case ColumnDataType.ColumnTypeInt16
                        iBool = CType(objTemp, Short)
                        If oColumn.DisplayFormat.Length = 0 Then
                            If ndad > -1 Then
                                sFinal = Utility.CPFormatNumber(iBool, ndad)
                            Else
                                sFinal = Utility.CPFormatNumber(iBool, oColumn.NumbericFormatName)
                            End If
                        Else
                            sFinal = Utility.CPFormatNumber(iBool, oColumn.DisplayFormat, oColumn.DisplayFormatCulturalAware)
                        End If
                        sb.Append(sFinal)
                        sOut = sOut & " cpvalue='" & iBool.ToString(System.Globalization.CultureInfo.InvariantCulture) & "'"
                        If oColumn.Suppressible Then sOut = sOut & " cpdisvalue=""" & sFinal & """"
                        If Me._bAllowSumLine And oColumn.TotalCalcuType = ColumnTotalCalcuType.AutoCalcu Then
                            If ForCell Then
                                oColumn.AddToSum(iBool)
                            End If
                        End If

                    Case ColumnDataType.ColumnTypeInt32
                        iInt = CType(objTemp, Integer)
                        If oColumn.DisplayFormat.Length = 0 Then
                            ' The month branch checks the column's own DisplayType, not the
                            ' displaytype argument, and applies only when DisplayFormat is empty.
                            ' A non-empty DisplayFormat therefore always formats the number as a
                            ' number.
                            If oColumn.DisplayType = ColumnDisplayType.MonthForInteger Then
                                sFinal = CPTableUtility.GetMonthString(iInt)
                            Else
                                If ndad > -1 Then
                                    sFinal = Utility.CPFormatNumber(iInt, ndad)
                                Else
                                    sFinal = Utility.CPFormatNumber(iInt, oColumn.NumbericFormatName)
                                End If
                            End If
                        Else
                            sFinal = Utility.CPFormatNumber(iInt, oColumn.DisplayFormat, oColumn.DisplayFormatCulturalAware)
                        End If

                        sb.Append(sFinal)
                        sOut = sOut & " cpvalue='" & iInt.ToString(System.Globalization.CultureInfo.InvariantCulture) & "'"
                        If oColumn.Suppressible Then
                            sOut = sOut & " cpdisvalue=""" & sFinal & """"
                        End If
                        If _bAllowSumLine And oColumn.TotalCalcuType = ColumnTotalCalcuType.AutoCalcu Then
                            If ForCell Then
                                oColumn.AddToSum(iInt)
                            End If
                        End If

                    Case ColumnDataType.ColumnTypeInt64
                        ' An Int64 is converted to Long and formatted with the shared order. Its
                        ' invariant text goes to cpvalue, and the Long is added to the total.
                        iBigInt = CType(objTemp, Int64)
                        If oColumn.DisplayFormat.Length = 0 Then
                            If ndad > -1 Then
                                sFinal = Utility.CPFormatNumber(iBigInt, ndad)
                            Else
                                sFinal = Utility.CPFormatNumber(iBigInt, oColumn.NumbericFormatName)
                            End If
                        Else
                            sFinal = Utility.CPFormatNumber(iBigInt, oColumn.DisplayFormat, oColumn.DisplayFormatCulturalAware)
                        End If
                        sb.Append(sFinal)
                        sOut = sOut & " cpvalue='" & iBigInt.ToString(System.Globalization.CultureInfo.InvariantCulture) & "'"
                        If oColumn.Suppressible Then
                            sOut = sOut & " cpdisvalue=""" & sFinal & """"
                        End If
                        If _bAllowSumLine And oColumn.TotalCalcuType = ColumnTotalCalcuType.AutoCalcu Then
                            If ForCell Then
                                oColumn.AddToSum(iBigInt)
                            End If
                        End If


                    ' A String is HTML-converted by ConvToHTML both for display and for
                    ' cpdisvalue, unlike the other types, which depend on Suppressible for
                    ' cpdisvalue. No cpvalue is written and nothing is summed.
                    Case ColumnDataType.ColumnTypeString
                        ' Trim is late-bound here, so the value has to be a String at run time. A
                        ' value that is only whitespace renders as &nbsp;.
                        sDataValue = objTemp.Trim
                        If sDataValue = "" Then
                            sb.Append("&nbsp;")
                            sOut = sOut & " cpdisvalue='&nbsp;'"
                        Else
                            sb.Append(Utility.ConvToHTML(sDataValue, True, False))
                            sOut = sOut & " cpdisvalue=""" & Utility.ConvToHTML(sDataValue, True, False) & """"
                        End If
                    ' A progress bar reads its actual and target values from its own column
                    ' indexes, and a null there becomes an empty string. This case is reached only
                    ' when the main field itself is not null.
                    Case ColumnDataType.ColumnProgressBar
                        If CPTableUtility.IsDbNull(oData, bFromDataset, oColumn.ColumnProgressBar.ActualColumn) Then
                            sCurrentTag1 = ""
                        Else
                            sCurrentTag1 = CPTableUtility.GetDataValue(oData, bFromDataset, oColumn.ColumnProgressBar.ActualColumn).ToString()
                        End If

                        If CPTableUtility.IsDbNull(oData, bFromDataset, oColumn.ColumnProgressBar.TargetColumn) Then
                            sCurrentTag2 = ""
                        Else
                            sCurrentTag2 = CPTableUtility.GetDataValue(oData, bFromDataset, oColumn.ColumnProgressBar.TargetColumn).ToString()
                        End If

                        ' A third value is passed to ToVML only when DTag3Index is set; that field
                        ' is converted to String. Otherwise an empty string is passed.
                        If oColumn.ColumnProgressBar.DTag3Index <> -1 Then
                            sb.Append(oColumn.ColumnProgressBar.ToVML(sCurrentTag1, sCurrentTag2, CType(CPTableUtility.GetDataValue(oData, bFromDataset, oColumn.ColumnProgressBar.DTag3Index), String)).ToString)
                        Else
                            sb.Append(oColumn.ColumnProgressBar.ToVML(sCurrentTag1, sCurrentTag2, ""))
                        End If

                    ' The status dot receives the whole row and the resolved index, and it builds
                    ' its own markup.
                    Case ColumnDataType.ColumnStatusDot
                        sb.Append(oColumn.ColumnStatusDot.ToVML(oData, iIndex))

				End Select
			End If

            ' A cell gets its collected attributes and the closing '>' of its td tag. Hover text
            ' is returned bare.
            If ForCell Then
                ' For a cell, the attribute text comes before the '>' that ends the opening td
                ' tag. For example, Int32 5 in a Suppressible column gives ` cpvalue='5'
                ' cpdisvalue="5">5`, where the 5 after the '>' is the cell content.
                Return sOut & ">" & sb.ToString
            End If
			Return sb.ToString
            End Function
	End Class
End Namespace
