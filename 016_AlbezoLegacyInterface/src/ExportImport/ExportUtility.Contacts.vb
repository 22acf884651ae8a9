' Merges rows that share a customer name into one row that carries a list of that customer's
' contacts. subCombineContactsByCustomers builds each row's first contact from its contact-type
' properties. It then folds every later row with the same name into that row as another contact,
' unless a contact with the same names is already listed. fIsContactField, fGetAttrPosByName and
' fIsContactExists answer the lookups, and fRemoveStructLine deletes each folded row by shifting
' later rows down. In every asProperties table, index 0 of the first dimension holds values and
' index 1 holds field names, one column per field.
Namespace ExportImport

    Partial Friend Module ExportUtility

#Region " Subs and functions to screen out repeating instances of one object children under its parent one "
        ''' <summary>
        ''' Subfuction looks thru the array of matches and finds, extracts and returns the contact names. After than all the next instances 
        ''' of contacts are removed and the resulting array is copied to the source array.
        ''' </summary>
        Public Sub subCombineContactsByCustomers(ByRef arrInp() As STRUCT_ROW)
            On Error GoTo Err_Descr


            Dim i, iPos, j, k, iBound, iBoundTmp As Integer
            Dim bIsFirst As Boolean
            Dim sLastName, sFirstName, sMiddleName As String

            ' A lone row with an empty customer name means there is nothing to combine, so the
            ' array is left untouched.
            If UBound(arrInp) = 0 AndAlso arrInp(0).sCustomerName = "" Then
                Exit Sub
            End If

            For i = 0 To UBound(arrInp)
                ' Any contacts already on the row are discarded; the list restarts with one entry
                ' whose property table has a single empty column.
                ReDim arrInp(i).stContacts(0)
                ReDim arrInp(i).stContacts(0).asProperties(1, 0)
                ' bIsFirst lets the first contact field fill the preallocated column, and only
                ' later fields widen the table; ReDim Preserve may grow only the last dimension,
                ' which is why fields are columns.
                bIsFirst = True
                'loop thru the rest of the properties and add all the contacts fields to the array
                For k = 0 To UBound(arrInp(i).asProperties, 2)
                    If fIsContactField(arrInp(i).asProperties(1, k)) Then
                        If LCase(arrInp(i).asProperties(1, k)) = "firstname" Then
                            arrInp(i).stContacts(0).sFirstName = arrInp(i).asProperties(0, k)
                        End If
                        If LCase(arrInp(i).asProperties(1, k)) = "lastname" Then
                            arrInp(i).stContacts(0).sLastName = arrInp(i).asProperties(0, k)
                        End If
                        If LCase(arrInp(i).asProperties(1, k)) = "middlename" Then
                            arrInp(i).stContacts(0).sMiddleName = arrInp(i).asProperties(0, k)
                        End If
                        If bIsFirst Then
                            bIsFirst = False
                        Else
                            ReDim Preserve arrInp(i).stContacts(0).asProperties(1, UBound(arrInp(i).stContacts(0).asProperties, 2) + 1)
                        End If
                        iBound = UBound(arrInp(i).stContacts(0).asProperties, 2)
                        arrInp(i).stContacts(0).asProperties(0, iBound) = arrInp(i).asProperties(0, k)
                        arrInp(i).stContacts(0).asProperties(1, iBound) = arrInp(i).asProperties(1, k)
                    End If
                Next
                ' Example: rows "Acme" John Smith, "acme" Jane Doe, "Acme" John Smith leave one
                ' row with contacts John Smith and Jane Doe, and the two later rows are removed,
                ' including the duplicate that added nothing.
                For j = i + 1 To UBound(arrInp)
                    If LCase(arrInp(i).sCustomerName) = LCase(arrInp(j).sCustomerName) Then
                        ' Positions are found in row i's names but values are read from row j, so
                        ' both rows are expected to share one column layout; a missing first or
                        ' last name becomes "<New>", and a missing middle name becomes "".
                        If fGetAttrPosByName(arrInp(i).asProperties, "FirstName", iPos) = 0 Then
                            sFirstName = arrInp(j).asProperties(0, iPos)
                        Else
                            sFirstName = "<New>"
                        End If
                        If fGetAttrPosByName(arrInp(i).asProperties, "LastName", iPos) = 0 Then
                            sLastName = arrInp(j).asProperties(0, iPos)
                        Else
                            sLastName = "<New>"
                        End If
                        If fGetAttrPosByName(arrInp(i).asProperties, "MiddleName", iPos) = 0 Then
                            sMiddleName = arrInp(j).asProperties(0, iPos)
                        Else
                            sMiddleName = ""
                        End If
                        If Not fIsContactExists(sFirstName, sMiddleName, sLastName, arrInp(i)) Then
                            'for cases when empty contact line needs to be replace, we don't want to increment the contacts count
                            If UBound(arrInp(i).stContacts) <> 0 OrElse arrInp(i).stContacts(0).sFirstName <> "" Then
                                ReDim Preserve arrInp(i).stContacts(UBound(arrInp(i).stContacts) + 1)
                            End If
                            iBoundTmp = UBound(arrInp(i).stContacts)
                            ReDim arrInp(i).stContacts(iBoundTmp).asProperties(1, 0)
                            bIsFirst = True
                            'loop thru the rest of the properties and add all the contacts fields to the array
                            For k = 0 To UBound(arrInp(j).asProperties, 2)
                                ' Field names are again taken from row i at the same column k
                                ' whose value is copied from row j.
                                If fIsContactField(arrInp(i).asProperties(1, k)) Then
                                    If LCase(arrInp(i).asProperties(1, k)) = "firstname" Then
                                        arrInp(i).stContacts(iBoundTmp).sFirstName = arrInp(j).asProperties(0, k)
                                    End If
                                    If LCase(arrInp(i).asProperties(1, k)) = "lastname" Then
                                        arrInp(i).stContacts(iBoundTmp).sLastName = arrInp(j).asProperties(0, k)
                                    End If
                                    If LCase(arrInp(i).asProperties(1, k)) = "middlename" Then
                                        arrInp(i).stContacts(iBoundTmp).sMiddleName = arrInp(j).asProperties(0, k)
                                    End If
                                    If bIsFirst Then
                                        bIsFirst = False
                                    Else
                                        ReDim Preserve arrInp(i).stContacts(iBoundTmp).asProperties(1, UBound(arrInp(i).stContacts(iBoundTmp).asProperties, 2) + 1)
                                    End If
                                    iBound = UBound(arrInp(i).stContacts(iBoundTmp).asProperties, 2)
                                    arrInp(i).stContacts(iBoundTmp).asProperties(0, iBound) = arrInp(j).asProperties(0, k)
                                    arrInp(i).stContacts(iBoundTmp).asProperties(1, iBound) = arrInp(j).asProperties(1, k)
                                End If
                            Next
                        End If
                        'if result of Remove function is 0, then there was only one line
                        'and it was replaced by the empty line
                        iPos = fRemoveStructLine(arrInp, j)
                        j = j - 1
                    End If
                    ' The For limits were fixed when each loop began, so these checks stop j and i
                    ' from running past the array as removals shrink it.
                    If j >= UBound(arrInp) Then Exit For
                Next
                If i >= UBound(arrInp) Then Exit Sub
            Next

            Exit Sub

Err_Descr:
            ' Any runtime error is re-raised with this routine's own number and tag, with the
            ' original description and number appended to the message.
            Err.Raise(-2147221487, "<SubCombine>", "<SubCombine>: " & Err.Description & Err.Number)
        End Sub

        ''' <summary>
        ''' Compares the three names case-insensitively against every contact already on the row;
        ''' all three must match, so "&lt;New&gt;" placeholders only match other placeholders.
        ''' </summary>
        Public Function fIsContactExists(ByVal sFirstName As String, ByVal sMiddleName As String, ByVal sLastName As String, ByRef udtI As STRUCT_ROW) As Boolean
            On Error GoTo Err_Descr
            Dim iCntr As Integer
            With udtI
                For iCntr = 0 To UBound(.stContacts)
                    If LCase(sFirstName) = LCase(.stContacts(iCntr).sFirstName) AndAlso LCase(sLastName) = LCase(.stContacts(iCntr).sLastName) AndAlso LCase(sMiddleName) = LCase(.stContacts(iCntr).sMiddleName) Then
                        Return True
                    End If
                Next
            End With
            Exit Function
Err_Descr:
            fIsContactExists = False
            Err.Raise(-2147221486, "<IsContactExists>", "<IsContactExists>: " & Err.Description & Err.Number)
        End Function

        ''' <summary>
        ''' A field is a contact field when its name equals, ignoring case, any entry in row 0 of
        ''' the module-level asContactFields table.
        ''' </summary>
        Public Function fIsContactField(ByVal sFieldName As String) As Boolean
            On Error GoTo Err_Descr
            Dim iCntr As Integer
            fIsContactField = False
            For iCntr = 0 To UBound(asContactFields, 2)
                If LCase(sFieldName) = LCase(asContactFields(0, iCntr)) Then
                    Return True
                End If
            Next
            Exit Function
Err_Descr:
            Err.Raise(-2147221485, "<IsContactName>", "<IsContactName>: " & Err.Description & Err.Number)

        End Function

        ''' <summary>
        ''' Returns 0 and sets lpos to the first column whose name in row 1 matches sName; sName is
        ''' trimmed but stored names are not. When nothing matches, it returns -1 and sets lpos to
        ''' -1.
        ''' </summary>
        Public Function fGetAttrPosByName(ByRef asProp As Object(,), ByVal sName As String, ByRef lpos As Int32) As Integer
            On Error GoTo Err_Descr
            Dim i As Integer
            fGetAttrPosByName = 0
            lpos = -1
            For i = 0 To UBound(asProp, 2)
                If LCase(asProp(1, i)) = LCase(Trim(sName)) Then
                    lpos = i
                    Exit For
                End If
            Next i
            If lpos = -1 Then
                fGetAttrPosByName = -1
                Exit Function
            End If
            Exit Function
Err_Descr:
            Err.Raise(-2147221484, "<GetAttrbyPosName>", "<GetAttrbyPosName>: " & Err.Description & Err.Number)
        End Function

#End Region

        ''' <summary>
        ''' Removes one row by copying each later row's fields one position down and then trimming
        ''' the last element; the return value is 0 when no error occurs.
        ''' </summary>
        Public Function fRemoveStructLine(ByRef arrInp() As STRUCT_ROW, ByRef iLineToRemove As Integer) As Integer
            On Error GoTo Err_Descr
            Dim i As Integer
            Dim arrTmp() As STRUCT_ROW
            ' With only one row there is nothing to shift, so the array is reset to a single empty
            ' row.
            If UBound(arrInp) = 0 Then
                ReDim arrInp(0)
                Exit Function
            End If

            arrTmp = arrInp
            fRemoveStructLine = 0
            For i = iLineToRemove + 1 To UBound(arrTmp)
                arrTmp(i - 1).asNamesList = arrTmp(i).asNamesList
                arrTmp(i - 1).asProperties = arrTmp(i).asProperties
                arrTmp(i - 1).bAccepted = arrTmp(i).bAccepted
                arrTmp(i - 1).sCustomerId = arrTmp(i).sCustomerId
                arrTmp(i - 1).sCustomerName = arrTmp(i).sCustomerName
                arrTmp(i - 1).stContacts = arrTmp(i).stContacts
            Next
            ' After the shift, the last element repeats its predecessor, so dropping it leaves
            ' exactly one fewer row.
            ReDim Preserve arrTmp(UBound(arrInp) - 1)
            arrInp = arrTmp
            Exit Function

Err_Descr:
            fRemoveStructLine = Err.Number
            Err.Raise(-2147221483, "<RemoveLine>", "<RemoveLine>: " & Err.Description & Err.Number)
        End Function

        ''' <summary>
        ''' Treats a row as having no contact when it holds exactly one contact with an empty first
        ''' name, the same test used when deciding whether to overwrite slot 0.
        ''' </summary>
        Public Function fIsContactEmpty(ByRef udtI As STRUCT_ROW) As Boolean
            On Error GoTo Err_Descr
            If UBound(udtI.stContacts) = 0 Then
                If udtI.stContacts(0).sFirstName = "" Then
                    Return True
                End If
            End If
            ' Returning here keeps normal execution from falling into the error handler below.
            Return False

Err_Descr:
            ' On error the row is reported as empty before the error is re-raised with this
            ' routine's own number.
            fIsContactEmpty = True
            Err.Raise(-2147221482, "<IsContactEmpty>", "<IsContactEmpty>: " & Err.Description & Err.Number)
        End Function

    End Module

End Namespace
