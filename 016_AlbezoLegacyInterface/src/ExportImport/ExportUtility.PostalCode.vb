' Validates and normalises the province and postal-code properties of a record for the
' ExportUtility module. ValidatePostalCode picks up to six province/postal entries from the
' property array. It resolves each province name to an id through GetProvince and checks each
' postal code against its country's templates through GetPostalCode, then writes the results back
' into the property array and the parameter table. Both helpers query the database through
' MainExecute with the utility connection string, and depend on module state such as the
' per-address country codes, mLanguage and oXMLDoc, which must be set before the call.
' fStripQuotes is a separate helper that peels surrounding double quotes off a value.
Imports System.Xml
Imports Albezo.GLOBALS.Base.COMClasses.Production
Imports ADODB
Imports Albezo.GLOBALS.Base.COMClasses.Schedule
Imports DataDefinitions


Namespace ExportImport

	Partial Module ExportUtility

		''' <summary>
		''' Expects asProp to hold values in row 0 and property names in row 1, with the second
		''' dimension indexing properties. bContact selects the Business/Home/Other names instead of
		''' Business1/2/3. Returns 0 when every present field passes and -1 if any fails. Checking
		''' goes on after a failure, so oCErrNode can collect several wprovince or wpostal elements,
		''' each holding the failing field name.
		''' </summary>
		Private Function ValidatePostalCode(ByRef asProp(,) As Object, ByRef hParameters As Hashtable, ByRef oCErrNode As XmlElement, ByRef bContact As Boolean) As Integer
			' The following function compares the value of postal codes entered
			' ensuring that it corresponds to the pattern defined by the user.
			Dim arrPostalParms(5) As ValidatePosition, vTemp As Object, i As Short
			Dim oChldNode As XmlElement
			Dim oTxtNode As XmlText
			Dim arrParms() As String

			ValidatePostalCode = 0

			' Reset every slot so that properties missing from asProp keep iPosition -1 and are
			' skipped by every later step, including the final write-back.
			For i = 0 To 5
				arrPostalParms(i).iPosition = -1
				arrPostalParms(i).sName = ""
				arrPostalParms(i).sValue = ""
			Next i

			If Not bContact Then

				' Names are matched case-insensitively through LCase; if a name occurs twice, the
				' later column overwrites the slot and only that column is written back.
				For i = 0 To UBound(asProp, 2)
					Select Case LCase(asProp(1, i))
						Case "business1province"
							arrPostalParms(0).iPosition = i
							arrPostalParms(0).sName = "Business1Province"
							arrPostalParms(0).sValue = asProp(0, i)
						Case "business1postal"
							arrPostalParms(1).iPosition = i
							arrPostalParms(1).sName = "Business1Postal"
							arrPostalParms(1).sValue = asProp(0, i)
						Case "business2province"
							arrPostalParms(2).iPosition = i
							arrPostalParms(2).sName = "Business2Province"
							arrPostalParms(2).sValue = asProp(0, i)
						Case "business2postal"
							arrPostalParms(3).iPosition = i
							arrPostalParms(3).sName = "Business2Postal"
							arrPostalParms(3).sValue = asProp(0, i)
						Case "business3province"
							arrPostalParms(4).iPosition = i
							arrPostalParms(4).sName = "Business3Province"
							arrPostalParms(4).sValue = asProp(0, i)
						Case "business3postal"
							arrPostalParms(5).iPosition = i
							arrPostalParms(5).sName = "Business3Postal"
							arrPostalParms(5).sValue = asProp(0, i)
					End Select
				Next i

				' With no country code for this address nothing is validated and no error is
				' raised: a present province gets the fixed GUID string and a present postal code
				' is blanked.
				If msCountryCode1 = vbNullString Then
					If arrPostalParms(0).iPosition >= 0 Then
						arrPostalParms(0).sValue = "{00000000-0000-0000-0000-000000000000}"
					End If
					If arrPostalParms(1).iPosition >= 0 Then
						arrPostalParms(1).sValue = ""
					End If
				Else
					If arrPostalParms(0).iPosition >= 0 Then
						' GetProvince yields the province id, or Nothing when no row matches or
						' the query fails; either failure is reported as wprovince, and the value
						' is replaced by the fixed GUID string so an unresolved name is not
						' written back.
						vTemp = GetProvince(msCountryCode1, arrPostalParms(0).sValue)
						If vTemp = Nothing Then
							ValidatePostalCode = -1
							oChldNode = oXMLDoc.CreateElement("wprovince")
							oTxtNode = oXMLDoc.CreateTextNode(arrPostalParms(0).sName)
							oChldNode.AppendChild(oTxtNode)
							oCErrNode.AppendChild(oChldNode)
							arrPostalParms(0).sValue = "{00000000-0000-0000-0000-000000000000}"
						Else
							arrPostalParms(0).sValue = vTemp
						End If
					End If

					If arrPostalParms(1).iPosition >= 0 Then
						' A nonzero result means no template matched or the lookup failed; the
						' field is reported as wpostal and blanked in the output, while a blank
						' input returns 0 and passes.
						Select Case GetPostalCode(msCountryCode1, arrPostalParms(1).sValue)
							Case Is <> 0 '-- Postal code is incorrect.
								ValidatePostalCode = -1
								oChldNode = oXMLDoc.CreateElement("wpostal")
								oTxtNode = oXMLDoc.CreateTextNode(arrPostalParms(1).sName)
								oChldNode.AppendChild(oTxtNode)
								oCErrNode.AppendChild(oChldNode)
								arrPostalParms(1).sValue = ""
							Case 0
						End Select
					End If
				End If

				' The second address pair repeats the same steps with msCountryCode2.
				If msCountryCode2 = vbNullString Then
					If arrPostalParms(2).iPosition >= 0 Then
						arrPostalParms(2).sValue = "{00000000-0000-0000-0000-000000000000}"
					End If
					If arrPostalParms(3).iPosition >= 0 Then
						arrPostalParms(3).sValue = ""
					End If
				Else
					If arrPostalParms(2).iPosition >= 0 Then
						vTemp = GetProvince(msCountryCode2, arrPostalParms(2).sValue)
						If vTemp = Nothing Then
							ValidatePostalCode = -1
							oChldNode = oXMLDoc.CreateElement("wprovince")
							oTxtNode = oXMLDoc.CreateTextNode(arrPostalParms(2).sName)
							oChldNode.AppendChild(oTxtNode)
							oCErrNode.AppendChild(oChldNode)
							arrPostalParms(2).sValue = "{00000000-0000-0000-0000-000000000000}"
						Else
							arrPostalParms(2).sValue = vTemp
						End If
					End If

					If arrPostalParms(3).iPosition >= 0 Then
						Select Case GetPostalCode(msCountryCode2, arrPostalParms(3).sValue)
							Case Is <> 0 '-- Postal code is incorrect.
								ValidatePostalCode = -1
								oChldNode = oXMLDoc.CreateElement("wpostal")
								oTxtNode = oXMLDoc.CreateTextNode(arrPostalParms(3).sName)
								oChldNode.AppendChild(oTxtNode)
								oCErrNode.AppendChild(oChldNode)
								arrPostalParms(3).sValue = ""
							Case 0
						End Select
					End If
				End If

				' The third address pair repeats the same steps with msCountryCode3.
				If msCountryCode3 = vbNullString Then
					If arrPostalParms(4).iPosition >= 0 Then
						arrPostalParms(4).sValue = "{00000000-0000-0000-0000-000000000000}"
					End If
					If arrPostalParms(5).iPosition >= 0 Then
						arrPostalParms(5).sValue = ""
					End If
				Else
					If arrPostalParms(4).iPosition >= 0 Then
						vTemp = GetProvince(msCountryCode3, arrPostalParms(4).sValue)
						If vTemp = Nothing Then
							ValidatePostalCode = -1
							oChldNode = oXMLDoc.CreateElement("wprovince")
							oTxtNode = oXMLDoc.CreateTextNode(arrPostalParms(4).sName)
							oChldNode.AppendChild(oTxtNode)
							oCErrNode.AppendChild(oChldNode)
							arrPostalParms(4).sValue = "{00000000-0000-0000-0000-000000000000}"
						Else
							arrPostalParms(4).sValue = vTemp
						End If
					End If

					If arrPostalParms(5).iPosition >= 0 Then
						Select Case GetPostalCode(msCountryCode3, arrPostalParms(5).sValue)
							Case Is <> 0 '-- Postal code is incorrect.
								ValidatePostalCode = -1
								oChldNode = oXMLDoc.CreateElement("wpostal")
								oTxtNode = oXMLDoc.CreateTextNode(arrPostalParms(5).sName)
								oChldNode.AppendChild(oTxtNode)
								oCErrNode.AppendChild(oChldNode)
								arrPostalParms(5).sValue = ""
							Case 0
						End Select
					End If
				End If

			Else

				' Contact records use different property names but fill the same slot layout, so
				' the validation and write-back code below works unchanged.
				For i = 0 To UBound(asProp, 2)
					Select Case LCase(asProp(1, i))
						Case "businessprovince"
							arrPostalParms(0).iPosition = i
							arrPostalParms(0).sName = "BusinessProvince"
							arrPostalParms(0).sValue = asProp(0, i)
						Case "businesspostal"
							arrPostalParms(1).iPosition = i
							arrPostalParms(1).sName = "BusinessPostal"
							arrPostalParms(1).sValue = asProp(0, i)
						Case "homeprovince"
							arrPostalParms(2).iPosition = i
							arrPostalParms(2).sName = "HomeProvince"
							arrPostalParms(2).sValue = asProp(0, i)
						Case "homepostal"
							arrPostalParms(3).iPosition = i
							arrPostalParms(3).sName = "HomePostal"
							arrPostalParms(3).sValue = asProp(0, i)
						Case "otherprovince"
							arrPostalParms(4).iPosition = i
							arrPostalParms(4).sName = "OtherProvince"
							arrPostalParms(4).sValue = asProp(0, i)
						Case "otherpostal"
							arrPostalParms(5).iPosition = i
							arrPostalParms(5).sName = "OtherPostal"
							arrPostalParms(5).sValue = asProp(0, i)
					End Select
				Next i

				' For contacts the country comes from msBusCountryCode, msHomeCountryCode and
				' msOtherCountryCode, one per address pair, and each pair follows the same rules
				' as above.
				If msBusCountryCode = vbNullString Then
					If arrPostalParms(0).iPosition >= 0 Then
						arrPostalParms(0).sValue = "{00000000-0000-0000-0000-000000000000}"
					End If
					If arrPostalParms(1).iPosition >= 0 Then
						arrPostalParms(1).sValue = ""
					End If
				Else
					If arrPostalParms(0).iPosition >= 0 Then
						vTemp = GetProvince(msBusCountryCode, arrPostalParms(0).sValue)
						If vTemp = Nothing Then
							ValidatePostalCode = -1
							oChldNode = oXMLDoc.CreateElement("wprovince")
							oTxtNode = oXMLDoc.CreateTextNode(arrPostalParms(0).sName)
							oChldNode.AppendChild(oTxtNode)
							oCErrNode.AppendChild(oChldNode)
							arrPostalParms(0).sValue = "{00000000-0000-0000-0000-000000000000}"
						Else
							arrPostalParms(0).sValue = vTemp
						End If
					End If

					If arrPostalParms(1).iPosition >= 0 Then
						Select Case GetPostalCode(msBusCountryCode, arrPostalParms(1).sValue)
							Case Is <> 0 '-- Postal code is incorrect.
								ValidatePostalCode = -1
								oChldNode = oXMLDoc.CreateElement("wpostal")
								oTxtNode = oXMLDoc.CreateTextNode(arrPostalParms(1).sName)
								oChldNode.AppendChild(oTxtNode)
								oCErrNode.AppendChild(oChldNode)
								arrPostalParms(1).sValue = ""
						End Select
					End If
				End If

				If msHomeCountryCode = vbNullString Then
					If arrPostalParms(2).iPosition >= 0 Then
						arrPostalParms(2).sValue = "{00000000-0000-0000-0000-000000000000}"
					End If
					If arrPostalParms(3).iPosition >= 0 Then
						arrPostalParms(3).sValue = ""
					End If
				Else
					If arrPostalParms(2).iPosition >= 0 Then
						vTemp = GetProvince(msHomeCountryCode, arrPostalParms(2).sValue)
						If vTemp = Nothing Then
							ValidatePostalCode = -1
							oChldNode = oXMLDoc.CreateElement("wprovince")
							oTxtNode = oXMLDoc.CreateTextNode(arrPostalParms(2).sName)
							oChldNode.AppendChild(oTxtNode)
							oCErrNode.AppendChild(oChldNode)
							arrPostalParms(2).sValue = "{00000000-0000-0000-0000-000000000000}"
						Else
							arrPostalParms(2).sValue = vTemp
						End If
					End If

					If arrPostalParms(3).iPosition >= 0 Then
						Select Case GetPostalCode(msHomeCountryCode, arrPostalParms(3).sValue)
							Case Is <> 0 '-- Postal code is incorrect.
								ValidatePostalCode = -1
								oChldNode = oXMLDoc.CreateElement("wpostal")
								oTxtNode = oXMLDoc.CreateTextNode(arrPostalParms(3).sName)
								oChldNode.AppendChild(oTxtNode)
								oCErrNode.AppendChild(oChldNode)
								arrPostalParms(3).sValue = ""
						End Select
					End If
				End If

				If msOtherCountryCode = vbNullString Then
					If arrPostalParms(4).iPosition >= 0 Then
						arrPostalParms(4).sValue = "{00000000-0000-0000-0000-000000000000}"
					End If
					If arrPostalParms(5).iPosition >= 0 Then
						arrPostalParms(5).sValue = ""
					End If
				Else
					If arrPostalParms(4).iPosition >= 0 Then
						vTemp = GetProvince(msOtherCountryCode, arrPostalParms(4).sValue)
						If vTemp = Nothing Then
							ValidatePostalCode = -1
							oChldNode = oXMLDoc.CreateElement("wprovince")
							oTxtNode = oXMLDoc.CreateTextNode(arrPostalParms(4).sName)
							oChldNode.AppendChild(oTxtNode)
							oCErrNode.AppendChild(oChldNode)
							arrPostalParms(4).sValue = "{00000000-0000-0000-0000-000000000000}"
						Else
							arrPostalParms(4).sValue = vTemp
						End If
					End If

					If arrPostalParms(5).iPosition >= 0 Then
						Select Case GetPostalCode(msOtherCountryCode, arrPostalParms(5).sValue)
							Case Is <> 0 '-- Postal code is incorrect.
								ValidatePostalCode = -1
								oChldNode = oXMLDoc.CreateElement("wpostal")
								oTxtNode = oXMLDoc.CreateTextNode(arrPostalParms(5).sName)
								oChldNode.AppendChild(oTxtNode)
								oCErrNode.AppendChild(oChldNode)
								arrPostalParms(5).sValue = ""
						End Select
					End If
				End If

			End If

			' Writes the normalised values back to their original columns. If hParameters also
			' holds the field under its lowercase name, only the first "!"-separated part is
			' replaced, e.g. "Ontario!a!b" becomes "<province id>!a!b".
			For i = 0 To UBound(arrPostalParms)
				If arrPostalParms(i).iPosition >= 0 Then
					asProp(0, arrPostalParms(i).iPosition) = arrPostalParms(i).sValue
					If hParameters.Contains(LCase(arrPostalParms(i).sName)) Then
						' The stored entry must contain at least two "!" separators, otherwise
						' arrParms(2) is out of range.
						arrParms = Split(hParameters(LCase(arrPostalParms(i).sName)), "!")
						hParameters(LCase(arrPostalParms(i).sName)) = arrPostalParms(i).sValue & "!" & arrParms(1) & "!" & arrParms(2)
					End If
				End If
			Next i
		End Function

		''' <summary>
		''' Returns 0 when the postal code fits one of the country's formats, when validation is off
		''' for the country, or when no format rows are found; returns -1 on mismatch or any error.
		''' </summary>
		Private Function GetPostalCode(sCountry As String, sPostalCode As String) As Integer
			Dim iIdx As Short
			Dim bPostalCodeValidation As Boolean
			Dim vPostalCodeFormat(-1) As Object, oPostalCodes As Recordset
			Dim sSQL As String
			Dim sTemplate As String
			Dim sCharTemplate As String
			Dim sCharPostal As String
			Dim bMatch As Boolean = True
			Dim lTemplate As Short
			Dim sParams(1) As Object

			On Error GoTo ErrHandler

			' No checking required if postal code has not
			' been entered.
			If Len(Trim(sPostalCode)) = 0 Then
				' A blank code leaves the Integer result at its default of 0, so empty postal
				' codes always pass.
				Exit Function
			End If

			' Formats are fetched per country and per the module language in mLanguage, with both
			' values passed as bound parameters; rows for deleted countries are excluded.
			sSQL = "Select distinct p.format, c.PostalCodeValidation from postalCode p, country c " &
					 " where p.CountryCode=c.Code and c.Code=? and c.deleted=0 and c.Language=? "
			sParams(0) = New Object() {"p1", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 3, VB2SQLString(sCountry)}
			sParams(1) = New Object() {"p2", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 3, VB2SQLString(mLanguage)}
			oPostalCodes = MainExecute(msUtility_ConnectionString, msUtility_ConnectionString, True, sSQL, New Object() {sParams})

			If Not oPostalCodes.EOF Then
				Do While Not oPostalCodes.EOF
					' The validation flag is read from each row, so the last row read decides it.
					bPostalCodeValidation = oPostalCodes.Fields("PostalCodeValidation").Value
					' The array starts empty and grows one element per row; lTemplate counts the
					' formats here and is reused as the loop index below.
					ReDim Preserve vPostalCodeFormat(lTemplate)
					vPostalCodeFormat(lTemplate) = oPostalCodes.Fields("format").Value
					lTemplate = lTemplate + 1
					oPostalCodes.MoveNext()
				Loop
			End If
			oPostalCodes.Close()
			oPostalCodes = Nothing

			' When validation is off, bMatch keeps its initial True, so the result is 0 without
			' comparing anything.
			If bPostalCodeValidation = True Then
				For lTemplate = 0 To UBound(vPostalCodeFormat)
					bMatch = False
					' A format can match only a code of equal length: "X#X #X#" accepts "K1A 0B1"
					' (each X a letter, each # a digit, the space literal) but rejects "K1A0B1",
					' which has six characters instead of seven.
					If Len(sPostalCode) = Len(vPostalCodeFormat(lTemplate)) Then
						bMatch = True
						sTemplate = vPostalCodeFormat(lTemplate)
						For iIdx = 1 To Len(sTemplate)
							' Check the format of the postal code by comparing
							' it to user-defined template.
							sCharTemplate = Mid(sTemplate, iIdx, 1)
							sCharPostal = Mid(sPostalCode, iIdx, 1)
							' X accepts only ASCII letters in either case, # accepts anything
							' IsNumeric approves, and every other template character must appear
							' literally.
							If sCharTemplate = "X" Then
								' Only validate alphabetic characters.
								If (sCharPostal > "Z" Or sCharPostal < "A") And (sCharPostal > "z" Or sCharPostal < "a") Then
									bMatch = False
								End If
							ElseIf sCharTemplate = "#" Then
								' Only validate numeric characters.
								If Not IsNumeric(sCharPostal) Then
									bMatch = False
								End If
							Else
								If sCharTemplate <> sCharPostal Then
									bMatch = False
								End If
							End If
						Next iIdx
					End If
					' The first matching format ends the search; if none matches, bMatch is left
					' False from the last format tried.
					If bMatch = True Then Exit For
				Next lTemplate
			End If

			If bMatch = False Then
				GetPostalCode = -1
			Else
				GetPostalCode = 0
			End If

			Exit Function
' Any database or conversion error closes the recordset if it is still open and reports the code
' as invalid.
ErrHandler:
			If oPostalCodes IsNot Nothing Then
				If oPostalCodes.State = ObjectStateEnum.adStateOpen Then
					oPostalCodes.Close()
				End If

				oPostalCodes = Nothing
			End If

			GetPostalCode = -1
			Exit Function

		End Function

		''' <summary>
		''' Maps a province name to its provinceid for the given country. Returns Nothing when no
		''' row matches or an error occurs, which the caller treats as a validation failure.
		''' </summary>
		Private Function GetProvince(sCountry As String, sProvince As String) As String
			Dim oRSProvince As Recordset
			Dim sSQL As String
			Dim sParams(1) As Object
			'Change for SQL Injection

			On Error GoTo ErrHandler

			GetProvince = Nothing

			' A blank province is not looked up and returns the fixed GUID string, which the
			' caller accepts as valid.
			If Trim(sProvince) = vbNullString Then
				GetProvince = "{00000000-0000-0000-0000-000000000000}"
			Else
				' The name must match exactly within the country and must not be deleted; only the
				' first returned row is used, and the name is passed as a wide string of up to 255
				' characters.
				sSQL = "select provinceid from  Province where CountryCode= ? and Name=? and deleted=0"
				sParams(0) = New Object() {"p1", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 3, VB2SQLString(sCountry)}
				sParams(1) = New Object() {"p2", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 255, VB2SQLString(sProvince)}
				oRSProvince = MainExecute(msUtility_ConnectionString, msUtility_ConnectionString, True, sSQL, New Object() {sParams})
				If Not oRSProvince.EOF Then
					GetProvince = oRSProvince.Fields("provinceid").Value
				End If
				oRSProvince.Close()
				oRSProvince = Nothing
			End If

			Exit Function
' On error the result is Nothing, so the caller records a wprovince error rather than failing.
ErrHandler:
			If oRSProvince IsNot Nothing Then
				If oRSProvince.State = ObjectStateEnum.adStateOpen Then
					oRSProvince.Close()
				End If

				oRSProvince = Nothing
			End If

			GetProvince = Nothing
			Exit Function

		End Function

		''' <summary>
		''' Repeatedly removes one outer pair of double quotes while the value both starts and ends
		''' with one: ""abc"" becomes "abc", then abc, and the loop stops because no quotes remain.
		''' </summary>
		Public Function fStripQuotes(ByVal vString As Object) As Object
			Dim bContinue As Boolean
			Const mlErrNum As Int32 = -2147221477

			On Error GoTo ErrHandler

			bContinue = True
			Do
				If Left(vString, 1) = Chr(34) And Right(vString, 1) = Chr(34) Then
					' A quoted value of four characters or fewer is replaced by an empty string,
					' and the loop ends.
					If Len(vString) > 4 Then
						vString = Mid(vString, 2, Len(vString) - 2)
					Else
						vString = ""
						bContinue = False
					End If
				Else
					bContinue = False
				End If
			Loop While bContinue

			fStripQuotes = vString
			Exit Function

' Any error is re-raised under a fixed error number, with the original description and number
' appended to the message.
ErrHandler:
			Err.Raise(mlErrNum, "<StripQuotes>", "<StripQuotes>: " & Err.Description & CStr(Err.Number))
			Exit Function

		End Function

	End Module

End Namespace
