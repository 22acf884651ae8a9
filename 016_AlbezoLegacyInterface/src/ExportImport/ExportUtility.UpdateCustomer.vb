' Merges one imported customer and its contacts into the database. Import values come from the
' shared arrays garCustomer and garvCont, each laid out with the value in row 0 and the column
' name in row 1. The code reads the stored customer row and writes a parameterised UPDATE for the
' columns that are blank. It then replaces the code, text, number, date and billing-office rows
' kept in side tables. Each contact is matched by customer and name: it is inserted when no live
' match exists, and gap-filled when one does. Every statement goes through MainExecute with
' positional ? marks, so each parameter array must follow the placeholder order exactly.
Option Strict Off
Option Explicit On
Imports ADODB
Imports System.IO
Imports Newtonsoft.Json

Namespace ExportImport
Partial Module ExportUtility

    ''' <summary>
    ''' sCustomerId keys the customer row and sResourceId is written as creator or updater. When
    ''' bDisDelContact is True, Deleted is left out of a matched contact's UPDATE. Returns True
    ''' after processing, including when no customer row is found. On a runtime error it closes the
    ''' recordset and raises instead.
    ''' </summary>
    Public Function UpdateSingCustomer(ByVal sResourceId As String, ByVal sCustomerId As Object, bDisDelContact As Boolean) As Boolean
        ' Function tag used as the source of the raised error and as the prefix of its message.
        Const sFUNC_NAME As String = "<UpdateSingCustomer>"
        Dim rsTemp As Recordset
        Dim sSQL As String
        Dim sColumn As String
        Dim vCol As Object
        Dim vKey As Object
        Dim i As Short
        Dim iCont As Short
        Dim iCnt As Short
        Dim iUp As Short
        Dim iBool As Short
        ' The attribute lookups fill these; maxL becomes a parameter size and colType picks the
        ' ADO data type.
        Dim pos As Integer, isAvt As Boolean, maxL As Integer, colType As String, postCont As Integer
        Dim bHaveAvt As Boolean
        Dim newCont As String
        Dim newContactId As String
        Dim sFirstName As String, sLastName As String, sMidName As String
        Dim oDate As Object
        Dim avarTemp As Object
        sFirstName = String.Empty
        sLastName = String.Empty
        sMidName = String.Empty
        colType = String.Empty
        'Grab the data
        On Error GoTo RETURN_ERROR
        ' Loads the stored row so each import column can be compared with what is already there.
        sSQL = "SELECT * FROM Customer WHERE CustomerID = ?"
        ReDim vKey(0)
        ' Each parameter is an array of name, ADO type, direction, size and value, and MainExecute
        ' binds the entries in array order to the ? marks.
        vKey(0) = {"CustomerId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, VB2SQLString(sCustomerId)}
        rsTemp = MainExecute(msUtility_ConnectionString, msUtility_ConnectionString, True, sSQL, vKey)
        sSQL = ""
        ' An unknown customer id skips all later work, including contacts, yet the function still
        ' ends with True.
        If Not rsTemp.EOF Then
            Call subVarInit()

            Dim varArr As Object
            ' This leaves one empty slot, and whether varArr(0) is still Nothing after the loop
            ' tells whether any column qualified.
            ReDim varArr(0)
            ' The second dimension of garCustomer indexes the imported columns.
            For i = 0 To UBound(garCustomer, 2) Step 1
                ' The colType and maxL used below are read after this lookup on the raw import
                ' name.
                fGetCustAttrByName(garCustomer(1, i), pos, isAvt, maxL, colType, 0)
                sColumn = garCustomer(1, i)
                ' Strips the prefix, so "Customer_Phone" becomes "phone", the name used both to
                ' read the recordset field and in the SET list.
                sColumn = Replace$(LCase$(sColumn), "customer_", "")
                Select Case LCase$(sColumn)
                    ' Code, text and billing-office entries are not read from the Customer
                    ' recordset; the second loop handles them.
                    Case "customercode1", "customercode2", "customercode3", "customertext1", "customertext2", "customertext3", "billingofficeid"
                    Case Else
                        vCol = rsTemp.Fields(sColumn).Value()
                End Select
                ' Name, key and audit columns are never written here; the fixed tail of the UPDATE
                ' sets the audit values.
                Select Case LCase$(sColumn)
                    '----- we don't need to update these columns
                    Case "name", "customerid", "deleted", "updatedby", "updatedon", "createdby", "createdon"
                    Case "customercode1", "customercode2", "customercode3", "customertext1", "customertext2", "customertext3", "billingofficeid"
                    Case Else
                        ' Only a column whose stored value is empty text or the zero GUID text is
                        ' written, so stored data is not overwritten. DBNull.ToString gives an
                        ' empty string, so null columns count as blank.
                        If vCol.ToString = String.Empty OrElse vCol.ToString = "{00000000-0000-0000-0000-000000000000}" Then
                            ' Grows the array by one slot per qualifying column; iCnt starts at
                            ' zero, so the first hit fills the slot made earlier.
                            ReDim Preserve varArr(iCnt)
                            Select Case LCase$(colType)
                                Case "id", "idlookup"
                                    ' Every branch takes the value from row 0 of the import; the
                                    ' branch only changes the ADO type and size.
                                    varArr(iCnt) = {sColumn, DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, VB2SQLString(garCustomer(0, i))}
                                Case "nvarchar"
                                    varArr(iCnt) = {sColumn, DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, maxL, VB2SQLString(garCustomer(0, i))}
                                Case "ntext"
                                    varArr(iCnt) = {sColumn, DataTypeEnum.adLongVarWChar, ParameterDirectionEnum.adParamInput, maxL, VB2SQLString(garCustomer(0, i))}
                                Case "lookup/country", "lookup"
                                    varArr(iCnt) = {sColumn, DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, maxL, VB2SQLString(garCustomer(0, i))}
                                Case "boolean"
                                    ' A numeric flag such as "1" becomes 1; any non-numeric text
                                    ' becomes 0.
                                    If IsNumeric(garCustomer(0, i)) Then
                                        iBool = CShort(garCustomer(0, i))
                                    Else
                                        iBool = 0
                                    End If
                                    varArr(iCnt) = {sColumn, DataTypeEnum.adBoolean, ParameterDirectionEnum.adParamInput, 1, iBool}
                            End Select
                            ' Two blank columns, phone and fax, give "phone = ?, fax = ?, ", and
                            ' the fixed tail below continues after the trailing comma.
                            sSQL = sSQL & sColumn & " = ?, "
                            iCnt = iCnt + 1
                        End If
                End Select
            Next i
            rsTemp.Close()
            If Not IsNothing(varArr(0)) Then
                ' With those two columns the statement has four ? marks: phone, fax, UpdatedBy and
                ' CustomerId. Deleted=0 also clears the row's deleted flag.
                sSQL = "UPDATE Customer SET " & sSQL & "UpdatedBy = ?, " & _
                    "UpdatedOn = GetDate(), Deleted=0 WHERE CustomerId = ?"
                ' With two qualifying columns iUp is 1, so ResourceId goes to slot 2 and
                ' CustomerId to slot 3, matching the placeholder order.
                iUp = UBound(varArr)
                ReDim Preserve varArr(iUp + 2)
                varArr(iUp + 1) = {"ResourceId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, VB2SQLString(sResourceId)}
                varArr(iUp + 2) = {"CustomerId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, VB2SQLString(sCustomerId)}
                Call MainExecute(msUtility_ConnectionString, msUtility_ConnectionString, True, sSQL, varArr)
            End If
            ' A second pass over the same import handles entries stored outside the Customer row;
            ' each one deletes and then inserts, so the import value replaces any earlier one.
            For i = 0 To UBound(garCustomer, 2) Step 1
                Select Case LCase(garCustomer(1, i))
                    Case "billingofficeid"
                        ' An empty import value leaves the stored billing office untouched.
                        If Len(garCustomer(0, i)) > 0 Then
                            ' Deleting every billing-office row first leaves the customer with
                            ' only the office given in the import.
                            sSQL = "Delete From CustomerBillingOffice Where CustomerID=?"
                            ReDim varArr(0)
                            varArr(0) = {"EntityId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, VB2SQLString(sCustomerId)}
                            MainExecute(msUtility_ConnectionString, msUtility_ConnectionString, True, sSQL, varArr)
                            sSQL = "insert into CustomerBillingOffice(CustomerID, BillingOfficeID) values (?, ?)"
                            ' Preserve keeps slot 0, but both slots are assigned again on the next
                            ' lines.
                            ReDim Preserve varArr(1)
                            varArr(0) = {"CustomerID", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, VB2SQLString(sCustomerId)}
                            varArr(1) = {"BillingOfficeID", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, VB2SQLString(garCustomer(0, i))}
                            MainExecute(msUtility_ConnectionString, msUtility_ConnectionString, True, sSQL, varArr)
                        End If
                    Case "customercode1", "customercode2", "customercode3"
                        If Len(garCustomer(0, i)) > 0 Then
                            ' Entity 'CUS' scopes these rows to customers, and ItemName picks
                            ' which of the three code slots is replaced.
                            sSQL = "Delete From UDFCode Where Entityid=? and ItemName=? and Entity='CUS'"
                            ReDim varArr(1)
                            varArr(0) = {"EntityId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, VB2SQLString(sCustomerId)}
                            ' Replace is case-sensitive and the name is not lower-cased here, so
                            ' "customercode1" becomes "CustomerCode1". The parameter size is the
                            ' length of the import name.
                            varArr(1) = {"ItemName", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, Len(garCustomer(1, i)), VB2SQLString(Replace(garCustomer(1, i), "customercode", "CustomerCode"))}
                            MainExecute(msUtility_ConnectionString, msUtility_ConnectionString, True, sSQL, varArr)

                            sSQL = "insert into UDFCode(EntityId, ItemName, Entity, UDFCode, UpdatedOn, UpdatedBy) values (?, ?, 'CUS', ?, GetDate(), ?)"
                            ReDim varArr(3)
                            varArr(0) = {"EntityId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, VB2SQLString(sCustomerId)}
                            varArr(1) = {"ItemName", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, Len(garCustomer(1, i)), VB2SQLString(Replace(garCustomer(1, i), "customercode", "CustomerCode"))}
                            ' The code value is bound as a GUID, so the import must carry an
                            ' identifier in GUID text form.
                            varArr(2) = {"UDFCode", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, VB2SQLString(garCustomer(0, i))}
                            varArr(3) = {"ResourceId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, VB2SQLString(msResourceId)}
                            MainExecute(msUtility_ConnectionString, msUtility_ConnectionString, True, sSQL, varArr)
                        End If
                    Case "customertext1", "customertext2", "customertext3"
                        'call the function to find out the column type
                        fGetCustAttrByName(garCustomer(1, i), pos, isAvt, maxL, colType, 0)
                        Select Case LCase(colType)
                            Case LCase("NVarchar")
                                If Len(garCustomer(0, i)) > 0 Then
                                    sSQL = "Delete From UDFText Where Entityid=? and ItemName=? and Entity='CUS'"
                                    ReDim varArr(1)
                                    varArr(0) = {"EntityId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, VB2SQLString(sCustomerId)}
                                    ' Here the name is lower-cased first, so "CUSTOMERTEXT2"
                                    ' becomes "customertext2" and then "CustomerText2".
                                    varArr(1) = {"ItemName", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, Len(garCustomer(1, i)), VB2SQLString(Replace(LCase(garCustomer(1, i)), "customertext", "CustomerText"))}
                                    MainExecute(msUtility_ConnectionString, msUtility_ConnectionString, True, sSQL, varArr)

                                    sSQL = "insert into UDFText (EntityId, ItemName, Entity, UDFText, UpdatedOn, UpdatedBy) values (?, ?, 'CUS', ?, GetDate(), ?)"
                                    ReDim varArr(3)
                                    varArr(0) = {"EntityId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, VB2SQLString(sCustomerId)}
                                    varArr(1) = {"ItemName", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, Len(garCustomer(1, i)), VB2SQLString(Replace(LCase(garCustomer(1, i)), "customertext", "CustomerText"))}
                                    ' The size is the length of the converted text, so the
                                    ' parameter is sized to the value itself rather than to the
                                    ' column.
                                    varArr(2) = {"UDFText", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, Len(VB2SQLString(garCustomer(0, i))), VB2SQLString(garCustomer(0, i))}
                                    varArr(3) = {"ResourceId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, VB2SQLString(msResourceId)}
                                    MainExecute(msUtility_ConnectionString, msUtility_ConnectionString, True, sSQL, varArr)
                                End If
                            Case LCase("Numeric")
                                ' A non-numeric value skips both the delete and the insert, so any
                                ' stored number stays.
                                If IsNumeric(garCustomer(0, i)) Then
                                    sSQL = "Delete From UDFNumber Where Entityid=? and ItemName=? and Entity='CUS'"
                                    ReDim varArr(1)
                                    varArr(0) = {"EntityId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, VB2SQLString(sCustomerId)}
                                    varArr(1) = {"ItemName", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, Len(garCustomer(1, i)), VB2SQLString(Replace(LCase(garCustomer(1, i)), "customertext", "CustomerText"))}
                                    MainExecute(msUtility_ConnectionString, msUtility_ConnectionString, True, sSQL, varArr)

                                    sSQL = "insert into UDFNumber(EntityId, ItemName, Entity, UDFNumber, UpdatedOn, UpdatedBy) values (?, ?, 'CUS', ?, GetDate(), ?)"
                                    ReDim varArr(3)
                                    varArr(0) = {"EntityId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, VB2SQLString(sCustomerId)}
                                    varArr(1) = {"ItemName", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, Len(garCustomer(1, i)), VB2SQLString(Replace(LCase(garCustomer(1, i)), "customertext", "CustomerText"))}
                                    ' Only this parameter carries the two extra entries, 28 and 4.
                                    ' The raw import value is bound here, not the VB2SQLString
                                    ' result.
                                    varArr(2) = {"UDFNumber", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 28, garCustomer(0, i), 28, 4}
                                    varArr(3) = {"ResourceId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, VB2SQLString(msResourceId)}
                                    MainExecute(msUtility_ConnectionString, msUtility_ConnectionString, True, sSQL, varArr)
                                End If
                            Case LCase("Date")
                                ' The same guard for dates: text that IsDate rejects leaves the
                                ' stored date row in place. Accepted text is converted with CDate.
                                If IsDate(garCustomer(0, i)) Then
                                    sSQL = "Delete From UDFDate Where Entityid=? and ItemName=? and Entity='CUS'"
                                    ReDim varArr(1)
                                    varArr(0) = {"EntityId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, VB2SQLString(sCustomerId)}
                                    varArr(1) = {"ItemName", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, Len(garCustomer(1, i)), VB2SQLString(Replace(LCase(garCustomer(1, i)), "customertext", "CustomerText"))}
                                    MainExecute(msUtility_ConnectionString, msUtility_ConnectionString, True, sSQL, varArr)

                                    sSQL = "insert into UDFDate(EntityId, ItemName, Entity, UDFDate, UpdatedOn, UpdatedBy) values (?, ?, 'CUS', ?, GetDate(), ?)"
                                    ReDim varArr(3)
                                    varArr(0) = {"EntityId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, VB2SQLString(sCustomerId)}
                                    varArr(1) = {"ItemName", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, Len(garCustomer(1, i)), VB2SQLString(Replace(LCase(garCustomer(1, i)), "customertext", "CustomerText"))}
                                    varArr(2) = {"UDFDate", DataTypeEnum.adDate, ParameterDirectionEnum.adParamInput, 0, CDate(garCustomer(0, i))}
                                    varArr(3) = {"ResourceId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, VB2SQLString(msResourceId)}
                                    MainExecute(msUtility_ConnectionString, msUtility_ConnectionString, True, sSQL, varArr)
                                End If
                            Case "Unknown"
                        End Select
                End Select

            Next i

            'now the contact table
            If Not IsNothing(garvCont) Then
                ' Each element of garvCont is one contact, laid out like garCustomer.
                For iCont = 0 To UBound(garvCont) Step 1
                    avarTemp = garvCont(iCont)
                    ' Resetting per contact keeps a previous contact's names from leaking into
                    ' this match.
                    sFirstName = String.Empty
                    sLastName = String.Empty
                    sMidName = String.Empty
                    ' Names are gathered only when the contact has at least two columns; otherwise
                    ' all three stay empty and the lookup matches on empty names.
                    If UBound(avarTemp, 2) > 0 Then
                        For i = 0 To UBound(avarTemp, 2) Step 1
                            If LCase(avarTemp(1, i)) = "firstname" Then
                                sFirstName = avarTemp(0, i)
                            End If
                            If LCase(avarTemp(1, i)) = "lastname" Then
                                sLastName = avarTemp(0, i)
                            End If
                            If LCase(avarTemp(1, i)) = "middlename" Then
                                sMidName = avarTemp(0, i)
                            End If

                        Next i
                    End If

                    ' The full name is computed once here and written to Name on both the insert
                    ' and the update.
                    Dim sContactFullName As String = GetFullName(sFirstName, sMidName, sLastName)
                    '--- now find out if we need to add a new contact, or update the existing one

                    sSQL = "SELECT * FROM Contact WHERE CustomerID = ?  and Upper(FirstName) = ?   and Upper(LastName) = ?  AND Upper(ISNULL(MiddleName,''))=? AND DELETED = 0x0"
                    ' The query upper-cases the stored names to match these upper-cased values, so
                    ' matching ignores case. ISNULL makes a null middle name equal to an empty
                    ' one, and only non-deleted rows match.
                    ReDim varArr(3)
                    varArr(0) = { _
                        "CustId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, VB2SQLString(sCustomerId)}
                    varArr(1) = { _
                        "FirstName", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, Len(sFirstName), UCase(sFirstName)}
                    varArr(2) = { _
                        "LastName", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, Len(sLastName), UCase(sLastName)}
                    varArr(3) = { _
                        "MidName", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, Len(sMidName), UCase(sMidName)}
                    ' The recordset stays open for both branches, because the update branch reads
                    ' field values and ContactId from it.
                    rsTemp = MainExecute(msUtility_ConnectionString, msUtility_ConnectionString, True, sSQL, varArr)
                    ReDim varArr(0)

                    ' EOF together with BOF means no row matched, so a new contact is inserted.
                    ' When several rows match, the update below uses the first.
                    If rsTemp.EOF AndAlso rsTemp.BOF Then
                        'insert a newContact
                        sSQL = "("
                        ' sSQL collects the column list while newCont collects one ? per column.
                        newCont = "("
                        ' When pos is 0 the column is taken as absent, and the value slot at
                        ' postCont is set to 1 before the column loop reads avarTemp.
                        pos = GetPosByName(avarTemp, "Contact_AvailableToAll", postCont)
                        '----- we will set this value here if avt is not in the import file
                        If pos = 0 Then '----- no Contact_AvailableToAll in the file
                            avarTemp(0, postCont) = 1
                            bHaveAvt = False
                        Else
                            bHaveAvt = True
                        End If
                        ' Every import column is bound for a new contact, names included, since a
                        ' new row has nothing to keep.
                        For i = 0 To UBound(avarTemp, 2) Step 1
                            fGetContAttrByName(avarTemp(1, i), pos, isAvt, maxL, colType, 0)
                            sColumn = avarTemp(1, i)
                            sColumn = Replace$(LCase$(sColumn), "contact_", "")
                            ' Slot i matches column i, which keeps the column list, the
                            ' placeholders and the parameters aligned.
                            ReDim Preserve varArr(i)
                            Select Case LCase$(colType)
                                Case "id", "idlookup"
                                    varArr(i) = {sColumn, DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, VB2SQLString(avarTemp(0, i))}
                                Case "nvarchar"
                                    varArr(i) = {sColumn, DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, maxL, VB2SQLString(avarTemp(0, i))}
                                Case "ntext"
                                    varArr(i) = {sColumn, DataTypeEnum.adLongVarWChar, ParameterDirectionEnum.adParamInput, maxL, VB2SQLString(avarTemp(0, i))}
                                Case "lookup/country", "lookup"
                                    varArr(i) = {sColumn, DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, maxL, VB2SQLString(avarTemp(0, i))}
                                Case "boolean"
                                    If IsNumeric(avarTemp(0, i)) Then
                                        iBool = CShort(avarTemp(0, i))
                                    Else
                                        iBool = 0
                                    End If
                                    varArr(i) = {sColumn, DataTypeEnum.adBoolean, ParameterDirectionEnum.adParamInput, 1, iBool}

                                Case "varchar"
                                    varArr(i) = {sColumn, DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, maxL, VB2SQLString(avarTemp(0, i))}
                                Case "date"
                                    ' Text that is not a date binds as DBNull, so a null is stored
                                    ' rather than the conversion failing.
                                    If IsDate(avarTemp(0, i)) Then
                                        oDate = CDate(avarTemp(0, i))
                                    Else
                                        oDate = DBNull.Value
                                    End If
                                    varArr(i) = {sColumn, DataTypeEnum.adDBTimeStamp, ParameterDirectionEnum.adParamInput, maxL, oDate}
                            End Select

                            sSQL = sSQL & sColumn & ", "
                            newCont = newCont & "?, "
                        Next i
                        rsTemp.Close()
                        ' The key is generated here, so it can be bound as a parameter.
                        newContactId = GetGUID()
                        iUp = UBound(varArr)
                        ' The two branches differ only in whether AvailableToAll is added to the
                        ' column list with a literal 1.
                        If bHaveAvt Then
                            sSQL = sSQL & "CustomerId, ContactId, CreatedBy, CreatedOn, UpdatedBy, UpdatedOn, AvailableToAll,Name )"
                            newCont = newCont & "?, ?, ?, GetDate(), ?, GetDate(), 1, ?)"
                            sSQL = "INSERT INTO Contact " & sSQL & " VALUES " & newCont
                        Else
                            sSQL = sSQL & "CustomerId, ContactId, CreatedBy, CreatedOn, UpdatedBy, UpdatedOn,Name)"
                            ' With columns firstname and lastname this gives seven ? marks: the
                            ' two file values, CustomerId, ContactId, CreatedBy, UpdatedBy and
                            ' Name. Both dates come from GetDate().
                            newCont = newCont & "?, ?, ?, GetDate(), ?, GetDate(),?)"
                            sSQL = "INSERT INTO Contact " & sSQL & " VALUES " & newCont
                        End If
                        ' The five appended parameters fill the fixed ? marks in order: customer
                        ' key, new contact key, creator, updater and full name.
                        ReDim Preserve varArr(iUp + 5)
                        varArr(iUp + 1) = {"CustomerId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, VB2SQLString(sCustomerId)}
                        varArr(iUp + 2) = {"CustomerId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, VB2SQLString(newContactId)}
                        varArr(iUp + 3) = {"ResourceId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, VB2SQLString(sResourceId)}
                        varArr(iUp + 4) = {"ResourceId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, VB2SQLString(sResourceId)}
                        varArr(iUp + 5) = {"fulName", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 255, VB2SQLString(sContactFullName)}
                        Call MainExecute(msUtility_ConnectionString, msUtility_ConnectionString, True, sSQL, varArr)

                    Else
                        '--- update the contact
                        sSQL = ""
                        ' The reset matters because the customer pass and earlier contacts leave
                        ' iCnt non-zero.
                        iCnt = 0
                        For i = 0 To UBound(avarTemp, 2) Step 1
                            '----- Get Column name
                            fGetContAttrByName(avarTemp(1, i), pos, isAvt, maxL, colType, 0)
                            sColumn = avarTemp(1, i)
                            sColumn = Replace$(LCase$(sColumn), "contact_", "")
                            ' Each import column name, once stripped of its prefix, must exist as
                            ' a field of the matched Contact row.
                            vCol = rsTemp.Fields(sColumn).Value()
                            Select Case LCase$(sColumn)
                                ' The match columns and keys are never rewritten.
                                Case "firstname", "lastname", "contactid", "customerid"
                                Case Else
                                    ' A value counts as blank when it is DBNull, Nothing, or a
                                    ' string that is empty or the zero GUID text. A non-string
                                    ' value such as a date or a boolean counts as filled.
                                    If IsDBNull(vCol) OrElse IsNothing(vCol) OrElse ((TypeOf vCol Is String) AndAlso (vCol = "" OrElse vCol = "{00000000-0000-0000-0000-000000000000}")) Then
                                        ReDim Preserve varArr(iCnt)
                                        Select Case LCase$(colType)
                                            Case "id", "idlookup"
                                                varArr(iCnt) = {sColumn, DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, VB2SQLString(avarTemp(0, i))}
                                            Case "nvarchar"
                                                varArr(iCnt) = {sColumn, DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, maxL, VB2SQLString(avarTemp(0, i))}
                                            Case "ntext"
                                                varArr(iCnt) = {sColumn, DataTypeEnum.adLongVarWChar, ParameterDirectionEnum.adParamInput, maxL, VB2SQLString(avarTemp(0, i))}
                                            Case "lookup/country", "lookup"
                                                varArr(iCnt) = {sColumn, DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, maxL, VB2SQLString(avarTemp(0, i))}
                                            Case "boolean"
                                                If IsNumeric(avarTemp(0, i)) Then
                                                    iBool = CShort(avarTemp(0, i))
                                                Else
                                                    iBool = 0
                                                End If
                                                varArr(iCnt) = {sColumn, DataTypeEnum.adBoolean, ParameterDirectionEnum.adParamInput, 1, iBool}

                                            Case "varchar"
                                                varArr(iCnt) = {sColumn, DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, maxL, VB2SQLString(avarTemp(0, i))}
                                            Case "date"
                                                If IsDate(avarTemp(0, i)) Then
                                                    oDate = CDate(avarTemp(0, i))
                                                Else
                                                    oDate = DBNull.Value
                                                End If
                                                varArr(iCnt) = {sColumn, DataTypeEnum.adDBTimeStamp, ParameterDirectionEnum.adParamInput, maxL, oDate}
                                        End Select
                                        sSQL = sSQL & sColumn & " = ?, "
                                        iCnt = iCnt + 1
                                    End If
                            End Select
                        Next i
                        ' When bDisDelContact is False, the statement also clears Deleted; the two
                        ' texts differ only in that.
                        If Not bDisDelContact Then
                            sSQL = "UPDATE Contact SET " & sSQL & "UpdatedBy = ?, UpdatedOn = GetDate(), Deleted=0, Name=? WHERE ContactId = ?"
                        Else
                            sSQL = "UPDATE Contact SET " & sSQL & "UpdatedBy = ?, UpdatedOn = GetDate(), Name =? WHERE ContactId = ?"
                        End If

                        ' varArr was reset to one empty slot after the lookup, so with no blank
                        ' columns no statement runs and Name and UpdatedOn keep their stored
                        ' values.
                        If Not IsNothing(varArr(0)) Then
                            ' The three extra parameters follow the tail's placeholder order:
                            ' UpdatedBy, Name, then ContactId for the WHERE.
                            iUp = UBound(varArr)
                            ReDim Preserve varArr(iUp + 3)
                            varArr(iUp + 1) = {"UpdateBy", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, VB2SQLString(sResourceId)}
                            varArr(iUp + 2) = {"FulName", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, Len(sContactFullName), sContactFullName}
                            ' ContactId is read from the matched row before the recordset is
                            ' closed below.
                            varArr(iUp + 3) = {"ContactId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, VB2SQLString(rsTemp.Fields("ContactId").Value())}
                            MainExecute(msUtility_ConnectionString, msUtility_ConnectionString, True, sSQL, varArr)
                        End If
                        rsTemp.Close()
                    End If
                Next iCont
            End If
        End If
        ' Clearing the shared contact list keeps the next call from importing these contacts
        ' again.
        garvCont = Nothing
        ' The recordset is still open here when no customer row was found, since only the other
        ' paths close it.
        If rsTemp.State = ADODB.ObjectStateEnum.adStateOpen Then rsTemp.Close()
        rsTemp = Nothing
        UpdateSingCustomer = True
        Exit Function
' Any runtime error after On Error lands here.
RETURN_ERROR:
        ' The recordset may be Nothing or already closed, depending on where the error occurred.
        If Not rsTemp Is Nothing Then
            If rsTemp.State = ADODB.ObjectStateEnum.adStateOpen Then rsTemp.Close()
            rsTemp = Nothing
        End If
        UpdateSingCustomer = False
        ' The raised error has number vbObjectError + 32 and a message with the original
        ' description and number appended. The raise happens right after the return value is set,
        ' so callers get an error, not False.
        Err.Raise(vbObjectError + 32, sFUNC_NAME, sFUNC_NAME & ": " & Err.Description & Err.Number)
    End Function

End Module
End Namespace
