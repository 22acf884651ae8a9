Namespace ExportImport
Partial Module ExportUtility

#Region "Globals"

#End Region

#Region "Helper functions"
    '**********************************************************
    'Name   Function fGetContAttrByName
    'Desc   Get info about a contact attribute
    'In     sName, meta data string for the attr
    'Out    returns -1 if attribute not found, info passed back
    '       position of attribute array
    '       is it required?
    '       size of attribute
    '       type of attribute
    '       [optional] position of attribute in the sorted contact attributes array
    'Date   2004-10-10
    '**********************************************************
    Public Function fGetContAttrByName(ByVal sName As String, ByRef lpos As Integer, ByRef bFReq As Boolean, ByRef lFsize As Integer, ByRef sFtype As String, Optional ByRef lP As Integer = 0) As Integer

        On Error GoTo ExitError

        Dim i As Integer
        Dim bFound As Boolean

        ' 0 means found, with the outputs filled from rows 0 to 4 of asContactFields (name,
        ' position, required, size, type). -1 means not found.
        fGetContAttrByName = 0
        bFound = False

        For i = 0 To UBound(asContactFields, 2)
            ' Only the argument is trimmed; the stored name is compared as it is, ignoring case.
            If LCase$(asContactFields(0, i)) = LCase(Trim$(sName)) Then
                lpos = asContactFields(1, i)
                bFReq = asContactFields(2, i)
                lFsize = asContactFields(3, i)
                sFtype = asContactFields(4, i)

                If Not IsNothing(lP) Then
                    ' lP receives the column index of the attribute within asContactFields.
                    lP = i
                End If

                bFound = True
                Exit For
            End If
        Next i

        If bFound Then
            Exit Function
        Else
            Return -1
        End If

ExitError:
        ' Each routine raises vbObjectError plus its own offset, appending the original
        ' description and number.
        Err.Raise(vbObjectError + 5, "<ContAttrbyName>", "<ContAttrbyName>: " & Err.Description & Err.Number)

    End Function

    '**********************************************************
    'Name   Procedure fFieldExists
    'Desc   checks to see if this field exists as an attribute
    'In     sField, string with field name
    'Out    true if the field exists, false if it does not
    'Date   Unknown
    '**********************************************************
    Public Function fFieldExists(ByVal sField As String) As Boolean

        On Error GoTo ExitError

        Dim i As Short

        fFieldExists = False

        ' Customer fields are searched before contact fields. The comparison ignores case but does
        ' not trim.
        For i = 0 To UBound(asCustomerFields, 2)

            If LCase(sField) = LCase$(asCustomerFields(0, i)) Then
                fFieldExists = True
                Exit Function
            End If

        Next

        For i = 0 To UBound(asContactFields, 2)
            If LCase(sField) = LCase$(asContactFields(0, i)) Then
                fFieldExists = True
                Exit Function
            End If
        Next

        Exit Function
ExitError:

        Err.Raise(vbObjectError + 7, "<FieldExists>", "<FieldExists>: " & Err.Description & Err.Number)

    End Function

    '**********************************************************
    'Name   Function fDuplicates
    'Desc   Checks to see if there are duplicates of a customer in the customer table
    'In     sFieldName - name of the customer
    '       arrHeader - header row from spreadsheet containg names of fields
    'Out    bool - false if no duplicates exist, true if there are duplicates
    'Date   2003-11-11
    '**********************************************************
    Private Function fDuplicates(ByVal sFieldName As String, ByVal arrHeader As Object) As Boolean

        On Error GoTo ExitError

        Dim iCount As Integer
        Dim I As Integer

        fDuplicates = False
        iCount = 0
        For I = 0 To UBound(arrHeader)

            If LCase$(arrHeader(I)) = LCase$(sFieldName) Then
                iCount = iCount + 1

                ' The result is True only when the name occurs at least twice in the header.
                If iCount > 1 Then
                    fDuplicates = True
                    Exit Function
                End If
            End If

        Next

        Exit Function
ExitError:

        Err.Raise(vbObjectError + 8, "<DuplicateField>", "<DuplicateField>: " & Err.Description & Err.Number)

    End Function

    '**********************************************************
    'Name   function fGetColumnPos
    'Desc   returns the position of a column in the spreadsheet
    '       fields based off the name in the header
    'In     vData - header row of data (1 dim array)
    '       sColumnName - name of attribute you are looking for
    'Out    position of column in range
    '**********************************************************
    Public Function fGetColumnPos(ByVal vData As Object, ByRef sColumnName As String) As Short

        On Error GoTo ErrorHandler

        Dim I As Short

        For I = 0 To UBound(vData)

            If LCase$(Trim$(vData(I))) = LCase$(Trim$(sColumnName)) Then
                ' The result is 1-based: header {"Name","Phone"} with "phone" gives 2. 0 means not
                ' found, and errors also end with 0, because the handler raises nothing.
                fGetColumnPos = I + 1
                Exit Function
            End If

        Next

ErrorHandler:

    End Function

    '**********************************************************
    'Name   Procedure fCheckRow
    'Desc   checks a row to see if it has the same number of columns
    '       as the header row.  If it does not, then this is invalid, 
    '       and information is put in the error log
    'In     arrHeader, the header row
    '       arrRow, the current row
    '       lRowNo, current row number
    'Out    true if the row is valid
    '	    false if the row is invalid
    'Date   Unknown
    '**********************************************************
    Public Function fCheckRow(ByVal arrHeader As Object, ByRef arrRow As Object, ByVal lRowNo As Integer) As Boolean

        On Error GoTo ExitError

        Dim oErr As System.Xml.XmlElement
        Dim oErrText As System.Xml.XmlText


        If Not IsArray(arrRow) Then
            oErr = oXMLDoc.CreateElement("invalidrow")
            oErrText = oXMLDoc.CreateTextNode(CStr(lRowNo))
            oErr.AppendChild(oErrText)
            oErrorNode.AppendChild(oErr)
            Exit Function
        End If

        ' A row with more columns than the header is logged as "lessheader" and rejected (False).
        ' A row that is not an array is logged as "invalidrow". Both use oXMLDoc and oErrorNode,
        ' which must be set first.
        If UBound(arrHeader) < UBound(arrRow) Then

            oErr = oXMLDoc.CreateElement("lessheader")
            oErrText = oXMLDoc.CreateTextNode(CStr(lRowNo))

            oErr.AppendChild(oErrText)
            oErrorNode.AppendChild(oErr)

            oErr = Nothing
        Else
            If UBound(arrHeader) > UBound(arrRow) Then
                ' A row shorter than the header is padded up to the header's upper bound. The new
                ' elements are empty, and the row then counts as valid.
                ReDim Preserve arrRow(UBound(arrHeader))
            End If
            Return True
        End If


        Exit Function
ExitError:
        Err.Raise(vbObjectError + 10, "<CheckRow>", "<CheckRow>: " & Err.Description & Err.Number)

    End Function

    '**********************************************************
    'Name   Procedure subSetFieldNames
    'Desc   Creates a new array for the data returned from a spreadsheet
    '       with the data in the first row and the field names in the second,
    '       renaming Middle Name to MiddleName, Last Name to LastName
    '       and Source to CampaignID
    'In     arrRow, array with data
    '       arrHeader, an array with column titles
    'Out    none
    'Date   Unknown
    '**********************************************************
    Public Sub subSetFieldNames(ByRef arrRow As Object, ByVal arrHeader As Object)

        On Error GoTo ExitError

        Dim I As Integer
        ' The loop runs over the header but the array is sized from the row. The row must
        ' therefore be at least as long as the header, which fCheckRow ensures by padding.
        Dim arrTmp(1, UBound(arrRow)) As Object

        For I = 0 To UBound(arrHeader)

            arrTmp(0, I) = arrRow(I)

            ' Only these exact header texts are renamed; the data stays in row 0 and the names go
            ' to row 1.
            Select Case arrHeader(I)

                Case "Middle Name"
                    arrTmp(1, I) = "MiddleName"

                Case "Last Name"
                    arrTmp(1, I) = "LastName"

                Case "Source"
                    arrTmp(1, I) = "CampaignID"

                Case Else
                    arrTmp(1, I) = arrHeader(I)

            End Select

        Next

        arrRow = arrTmp

        Exit Sub
ExitError:

        Err.Raise(vbObjectError + 11, "<Subsetfields>", "<Subsetfields>: " & Err.Description & Err.Number)

    End Sub

    '**********************************************************
    'Name    function fGetArrPosByName
    'Desc    return the position of the field that is named in the spreadsheet
    'In     an array (arrData), data in spreadsheet
    '	    a field name (sColumnName) that we want to get the associated value
    'from ie. MiddleName, LastName
    'Out    the position of the value in the spreadsheet
    'Note this function is just like fgetcolumnpos except that it works for
    ''arrays
    '**********************************************************
    Public Function fGetArrPosByName(ByVal arrData As Object, ByRef sColumnName As String) As Short

        On Error GoTo ExitError

        Dim I As Short

        fGetArrPosByName = -1

        For I = 0 To UBound(arrData, 2)

            If LCase$(Trim$(arrData(1, I))) = LCase$(Trim$(sColumnName)) Then
                ' The result is a 0-based index into row 1 of the 2-D array. A name that is not
                ' found yields -1.
                fGetArrPosByName = I
                Exit Function
            End If

        Next

        Exit Function
ExitError:

        fGetArrPosByName = 0
        Err.Raise(vbObjectError + 12, "<GetPosbyName>", "<GetPosbyName>: " & Err.Description & Err.Number)

    End Function


    '**********************************************************
    'Name   function fIsUDTEmpty
    'Desc   checks to see if something is still set to the initial blank value
    'In     udti, structure for a row of data
    'Out    returns true if the structure is empty(always should be).
    '   	returns false if the structure is not empty(always should false)
    'Date   Unknown
    '**********************************************************
    Public Function fIsUDTEmpty(ByRef udtI() As STRUCT_ROW) As Boolean

        On Error GoTo ExitError

        ' The list counts as empty only when it has exactly one element and that element has no
        ' customer name.
        If UBound(udtI) = 0 Then
            If udtI(0).sCustomerName = "" Then
                Return True
            End If
        End If
        Return False

ExitError:

        ' The result is set to True before the error is raised.
        fIsUDTEmpty = True

        Err.Raise(vbObjectError + 13, "<IsEmpty>", "<IsEmpty>: " & Err.Description & Err.Number)

    End Function

    '*****************************************
    'Name:  function fGetCloseNames           *********************************************
    'Desc:  return an array of names that are similar to the current name
    '*****************************************
    Public Function fGetCloseNames(ByVal sCustomerName As String, ByRef asMatches As Object, ByVal iRecCount As Short) As Integer
        'sCustomerName, name of the wanted customer
        'asmatches, array that contains all of the matches
        'iReccCount, number of records currently contained in the array

        Dim rsClose As ADODB.Recordset
        Dim asType(0) As Object
        Dim i As Integer
        Dim sSearch As String
        Dim sTmp As String = String.Empty
        Dim stmp2 As String = String.Empty
        Dim asNameWords As Object = Nothing

        On Error GoTo ExitError

        'build search string
        sSearch = "SELECT TOP " & iMaxClose & " CustomerId, Name, Deleted," &
                " Business1Address, Business1AddressLine2, Business1AddressLine3, MainPhone" &
                " FROM Customer WHERE ("


        'centre string for searching
        For i = 0 To UBound(asClose)
            'check to see if this is the first replace string that is being added
            If i = 0 Then
                'remove from string
                sTmp = "REPLACE(Name, '" & Replace(asClose(i), "'", "''") & "', '')"

                ' The same strings are stripped from the input in VB as from the stored Name in
                ' SQL. With two entries A and B, the SQL side becomes
                ' REPLACE(REPLACE(Name,'A',''),'B',''), and equality is tested after both
                ' removals.
                stmp2 = Replace(sCustomerName, asClose(i), "")
            Else
                'rmv from string
                sTmp = "REPLACE(" & sTmp & ", '" & Replace(asClose(i), "'", "''") & "', '')"

                stmp2 = Replace(stmp2, asClose(i), "")
            End If
        Next

        sSearch = sSearch & sTmp & " = '" & Replace(stmp2, "'", "''") & "'"

        'we ALSO want to be sure to get the first word of the company
        'this sometimes fixes problems with expansions of names like international business machines,IBM

        i = fNumOfWords(sCustomerName, asNameWords)

        ' The first cleaned word is matched as a prefix. '|' is the LIKE escape character, so the
        ' formatted word must use '|' for escaping.
        sSearch = sSearch &
                " OR UPPER(Name) like UPPER(N'" & COMUtils.FormatSQLLikeString(asNameWords(0)) & "%') ESCAPE '|' )"

        'Next we are checking to be sure that we do not return any duplicate company names - which would be a valid match
        sSearch = sSearch & " AND Name !=?"

        ' When bDiscardDelComp is set, deleted customers never appear as close matches.
        If bDiscardDelComp Then
            sSearch = sSearch & " AND Deleted = 0"
        End If

        sSearch = sSearch & " order by Name"
        ' The parameter has a maximum size of 255 characters.
        asType(0) = New Object() {"p1", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 255, COMUtils.VB2SQLString(UCase(sCustomerName))}

        'execute the statement and check for results.
        rsClose = COMUtils.MainExecute(msUtility_ConnectionString, msUtility_ConnectionString, True, sSearch, New Object() {asType})

        If rsClose.EOF AndAlso rsClose.BOF Then
            rsClose.Close()
            rsClose = Nothing
            ' With no rows found, the result is -1 only when asMatches holds no earlier matches;
            ' otherwise it is 0, the same as when matches were added.
            If Not IsNothing(asMatches(0, 0)) Then
                Exit Function
            Else
                Return -1
            End If
        Else
            'loop through resultset and add to results list
            While Not rsClose.EOF
                'resize so that the company details will fit
                ReDim Preserve asMatches(6, iRecCount)

                asMatches(0, iRecCount) = rsClose.Fields(0).Value.ToString() 'GP_value, customerid
                asMatches(1, iRecCount) = rsClose.Fields(1).Value.ToString() 'company name
                ' Status is stored as "1" when Deleted reads as true and "0" otherwise.
                asMatches(2, iRecCount) = CStr(IIf(rsClose.Fields(2).Value.ToString().ToLower() = "true", "1", "0")) 'status
                asMatches(3, iRecCount) = COMUtils.SQL2VBString(rsClose.Fields(3).Value.ToString)
                asMatches(4, iRecCount) = COMUtils.SQL2VBString(rsClose.Fields(4).Value.ToString)
                asMatches(5, iRecCount) = COMUtils.SQL2VBString(rsClose.Fields(5).Value.ToString)
                asMatches(6, iRecCount) = COMUtils.SQL2VBString(rsClose.Fields(6).Value.ToString)

                iRecCount = iRecCount + 1
                rsClose.MoveNext()
            End While


            rsClose.Close()
            rsClose = Nothing

        End If

        Return 0

ExitError:

        fGetCloseNames = 0

        If Not rsClose Is Nothing Then
            If rsClose.State = ADODB.ObjectStateEnum.adStateOpen Then rsClose.Close()
            rsClose = Nothing
        End If

        Err.Raise(vbObjectError + 14, "<GetCloseNames>", "<GetCloseNames>: " & Err.Description & Err.Number)

    End Function

    '**********************************************************
    'Name:  function fNumOfWords
    'Desc:  Check how many words are in the name in order to get any words to search
    '       for that may not exist in our actual customer name, but if the user searched for the
    'In:    sName, name of the customer
    'Out:   returns the number of words that were found then the words themselves
    'Date:  Unknown
    '**********************************************************
    Public Function fNumOfWords(ByVal sName As String, ByRef asNameWords As Object) As Integer

        On Error GoTo ExitError

        Dim asTemp As Object
        Dim i As Integer
        Dim I2 As Integer

        sName = Trim$(sName)
        fNumOfWords = 1

        asTemp = Split(sName, " ")

        If Not IsArray(asTemp) Then
            ReDim asTemp(0)
            asTemp(0) = sName
        End If

        For i = 0 To UBound(asTemp)

            For I2 = 0 To UBound(asClose)

                ' Only single-character asClose entries can match here, since just the last
                ' character is compared. Consecutive spaces in the name yield empty words.
                If Right$(asTemp(i), 1) = asClose(I2) Then
                    asTemp(i) = Left(asTemp(i), Len(asTemp(i)) - 1)
                End If

                ' This check sits inside the asClose loop, so one trailing digit can be removed
                ' per asClose entry. With two entries, "ABC12" becomes "ABC".
                If IsNumeric(Right$(asTemp(i), 1)) Then
                    asTemp(i) = Left$(asTemp(i), Len(asTemp(i)) - 1)
                End If

            Next

        Next

        asNameWords = asTemp
        fNumOfWords = UBound(asNameWords) + 1

        Exit Function
ExitError:


        Err.Raise(vbObjectError + 15, "<NumofWords>", "<NumofWords>: " & Err.Description & Err.Number)

    End Function
#End Region

    Public Function fPrepareUDTs() As Boolean

        fPrepareUDTs = True

        On Error GoTo ExitError

        ' The new-customer list is combined before udtQlist; the result stays True unless an error
        ' is raised.
        subCombineContactsByCustomers(udtNewCList)
        subCombineContactsByCustomers(udtQlist)


        Exit Function


ExitError:
        fPrepareUDTs = False
        Err.Raise(vbObjectError + 16, "<PrepareUDTs>", "<PrepareUDTS>: " & Err.Description & Err.Number)

    End Function


End Module

End Namespace
