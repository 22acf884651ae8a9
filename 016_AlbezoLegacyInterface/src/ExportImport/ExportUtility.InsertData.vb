' Imports a batch of customer rows, each with optional contacts, into the database and records the
' outcome in a shared XML document. For every customer, ValidateFields fills a hashtable keyed by
' lower-case column name with "value!size!type" strings. A customer that fails validation adds an
' error element under oErrorNode. A valid one gets default sales status and flag values, a new
' GUID, one parameterised Customer insert, and follow-up inserts for billing office and
' user-defined code, text, number and date fields. Contacts are validated next and inserted only
' when their parent customer was inserted in the same pass, and every inserted row is marked
' added, listed under oImportComp or oImportCont and counted.
Option Strict Off
Option Explicit On
Imports System.Xml
Imports ADODB
Namespace ExportImport
Partial Friend Module ExportUtility

    ''' <summary>
    ''' Writes each inserted customer's new id and an added action back into the caller's array.
    ''' Returns 0 on success; every runtime error is raised again from the handler at the end, so no
    ''' other return value is ever produced.
    ''' </summary>
    Public Function fInsertData(ByRef udtNew() As STRUCT_ROW) As Integer
        Dim ilCompCount As Short
        Dim ilContCount As Short
        Dim iCount As Object
        Dim iIndex As Integer
        Dim iKeyIndex As Integer
        Dim sAttr As String = String.Empty

        ' Holds the Qualified flag (0 or 1) for a customer and is then reused as the contact loop
        ' index.
        Dim i As Object
        Dim newcomp As XmlElement, newcont As XmlElement
        Dim ctext As XmlText

        Dim sComp_ID As String
        Dim sCont_ID As String, sCont_Name As String
        Dim dtTmp As Object
        Dim iBoolVal As Short
        Dim html As XmlElement
        Dim arrValues() As String
        Dim hCollection As Hashtable
        Dim sValue As Object
        Dim o As Object
        ' Parameter list for the statement being built, reused for every insert. Each entry is an
        ' object array of name, ADO data type, direction, size and value, and its order must match
        ' the order of the "?" placeholders in the SQL.
        Dim curval As Object
        ' Next free slot in curval while the Customer parameters are filled.
        Dim maxrows As Object
        Dim sCustinsertsql As String
        Dim qmarks As String
        Dim iArr As Object, valuetype As String
        Dim z As Object

        ' Any runtime error below jumps to the handler at the end, which stops the whole batch;
        ' rows already inserted by earlier calls are not undone here.
        On Error GoTo hell

        Const sPROC_NAME As String = "<InsertData>"

        '**************************
        ' Insert Parents
        '**************************

        If Not fIsUDTEmpty(udtNew) Then
            ' Works only on the caller's array in place; an empty array skips straight to writing
            ' zero counts.
            For iCount = 0 To UBound(udtNew)

                '**************************
                ' Insert Parent
                '**************************

                html = oXMLDoc.CreateElement("companyerror")

                'Add the attribute to the XML node.
                html.SetAttribute("custname", COMUtils.SQL2VBString(udtNew(iCount).sCustomerName))
                ' Cleared for every customer so the contact block can tell whether this customer
                ' was inserted. Without it, contacts of a customer that failed validation would be
                ' linked to the previous customer's id.
                sComp_ID = vbNullString
                ' ValidateFields fills this table with the customer's validated columns, keyed in
                ' lower case as the lookups below expect.
                hCollection = New Hashtable

                ' A nonzero result means the customer failed validation; the error element is
                ' attached only if it actually received child nodes, so empty error entries never
                ' appear in the output.
                If ValidateFields(udtNew(iCount).asProperties, html, hCollection, iKeyIndex, sAttr, True, False) <> 0 Then
                    If html.ChildNodes.Count > 0 Then oErrorNode.AppendChild(html)
                Else

                    ' SalesStatus also drives Qualified. A missing or blank status is stored as
                    ' "N!3!Lookup" and the customer counts as qualified. A status of "u" or "U"
                    ' makes Qualified 0, and any other status makes it 1.
                    If fGetAttrPosByName(udtNew(iCount).asProperties, "SalesStatus", iIndex) = 0 Then

                        If udtNew(iCount).asProperties(0, iIndex) = "" OrElse IsDBNull(udtNew(iCount).asProperties(0, iIndex)) OrElse IsNothing(udtNew(iCount).asProperties(0, iIndex)) Then
                            hCollection(LCase("SalesStatus")) = "N!3!Lookup"
                            i = 1
                        Else
                            'Need to check if the base is "U" for unqualified.
                            If LCase(udtNew(iCount).asProperties(0, iIndex)) = "u" Then
                                i = 0
                            Else
                                i = 1
                            End If
                        End If
                    Else
                        hCollection.Add(LCase("SalesStatus"), "N!3!Lookup")
                        i = 1
                    End If

                    ' Qualified is always set from i and overwrites any value that came through
                    ' validation. For example, status "U" stores "0!1!Boolean".
                    If hCollection.Contains(LCase("Qualified")) Then
                        hCollection(LCase("Qualified")) = i & "!1!Boolean"
                    Else
                        hCollection.Add(LCase("Qualified"), i & "!1!Boolean")
                    End If
                    ' AllowEngagement defaults to true when the property is absent or null; a
                    ' value that is present is kept as ValidateFields stored it.
                    If fGetAttrPosByName(udtNew(iCount).asProperties, "AllowEngagement", iIndex) = 0 Then
                        If IsDBNull(udtNew(iCount).asProperties(0, iIndex)) OrElse IsNothing(udtNew(iCount).asProperties(0, iIndex)) Then
                            hCollection(LCase("AllowEngagement")) = "1!1!Boolean"
                        End If
                    Else
                        hCollection.Add(LCase("AllowEngagement"), "1!1!Boolean")
                    End If
                    ' The property is looked up as Customer_AvailableToAll, but its default is
                    ' stored under the key availabletoall, which becomes the column name.
                    If fGetAttrPosByName(udtNew(iCount).asProperties, "Customer_AvailableToAll", iIndex) = 0 Then
                        If IsDBNull(udtNew(iCount).asProperties(0, iIndex)) OrElse IsNothing(udtNew(iCount).asProperties(0, iIndex)) Then
                            hCollection(LCase("AvailableToAll")) = "1!1!Boolean"
                        End If
                    Else
                        hCollection.Add(LCase("AvailableToAll"), "1!1!Boolean")
                    End If

                    ' The new customer id is generated here rather than by the database, so the
                    ' same value can be reused for the UDF, billing office and contact rows below.
                    sComp_ID = GetGUID()

                    'To make sure we in the loop and not add values to the insert statment
                    'when there are no value.
                    maxrows = 0
                    'Count all the parameters for the command.
                    For o = 0 To hCollection.Count - 1
                        sValue = LCase(hCollection.Keys(o))
                        If Not (sValue = "customercode1" OrElse sValue = "customercode2" OrElse sValue = "customercode3" OrElse sValue = "customertext1" OrElse sValue = "customertext2" OrElse sValue = "customertext3" OrElse sValue = "billingOfficeid") Then
                            'Adding 1 to the rowcount since there will now have something to insert in that row.
                            maxrows = maxrows + 1
                        End If
                    Next o
                    ' Sized to every key, but only the ordinary customer columns are placed into
                    ' it, packed from index 0 through maxrows.
                    ReDim curval(hCollection.Count - 1)
                    'set the rowcount back to zero so we can start inserting into the array.
                    maxrows = 0
                    sCustinsertsql = "("
                    qmarks = "("
                    ' Builds the column list and the matching "?" list together. The three
                    ' customercode keys, the three customertext keys and billingofficeid are left
                    ' out because they go to separate tables in the next pass.
                    For o = 0 To hCollection.Count - 1
                        sValue = LCase(hCollection.Keys(o))
                        If Not (sValue = "customercode1" OrElse sValue = "customercode2" OrElse sValue = "customercode3" OrElse sValue = "customertext1" OrElse sValue = "customertext2" OrElse sValue = "customertext3" OrElse sValue = "billingofficeid") Then
                            ' Field 0 is the value, field 1 the size and field 2 the type name.
                            ' For example, "N!3!Lookup" becomes a three-character adVarChar
                            ' parameter with value N.
                            arrValues = Split(hCollection.Item(hCollection.Keys(o)), "!")
                            sCustinsertsql = sCustinsertsql & hCollection.Keys(o) & ", "
                            qmarks = qmarks & "?, "
                            valuetype = LCase(arrValues(2))
                            Select Case valuetype
                                Case "id", "idlookup"
                                    curval(maxrows) = New Object() {hCollection.Keys(o), DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, COMUtils.VB2SQLString(arrValues(0))}
                                Case "nvarchar"
                                    curval(maxrows) = New Object() {hCollection.Keys(o), DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, CShort(arrValues(1)), COMUtils.VB2SQLString(arrValues(0))}
                                Case "ntext"
                                    curval(maxrows) = New Object() {hCollection.Keys(o), DataTypeEnum.adLongVarWChar, ParameterDirectionEnum.adParamInput, CShort(arrValues(1)), COMUtils.VB2SQLString(arrValues(0))}
                                Case "lookup/country", "lookup"
                                    curval(maxrows) = New Object() {hCollection.Keys(o), DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, CShort(arrValues(1)), COMUtils.VB2SQLString(arrValues(0))}
                                Case "boolean"
                                    ' A non-numeric boolean value is sent as 0 (false).
                                    If IsNumeric(arrValues(0)) Then iBoolVal = CShort(arrValues(0)) Else iBoolVal = 0
                                    curval(maxrows) = New Object() {hCollection.Keys(o), DataTypeEnum.adBoolean, ParameterDirectionEnum.adParamInput, 1, iBoolVal}
                            End Select
                            maxrows = maxrows + 1

                        End If
                    Next o

                    ' Adds the fixed audit columns. CreatedOn and UpdatedOn are filled by
                    ' GetDate() on the server, so only CustomerId, CreatedBy and UpdatedBy need
                    ' parameters. With three ordinary keys this gives eight columns and six "?"
                    ' marks.
                    sCustinsertsql = sCustinsertsql & "CustomerId, CreatedBy, CreatedOn, UpdatedBy, UpdatedOn)"
                    qmarks = qmarks & "?, ?, GetDate(), ?, GetDate())"
                    sCustinsertsql = "INSERT INTO Customer " & sCustinsertsql & " VALUES " & qmarks

                    ' Grows the list by the three parameters for the appended columns. With three
                    ' ordinary keys, an upper bound of 2 becomes 5, giving six entries for six
                    ' placeholders.
                    o = UBound(curval)
                    ReDim Preserve curval(o + 3)

                    curval((o + 1)) = New Object() {"CustomerId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, COMUtils.VB2SQLString(sComp_ID)}
                    ' Both ResourceId entries take the importing resource's id for CreatedBy and
                    ' UpdatedBy; binding is positional, so the names are only labels.
                    curval((o + 2)) = New Object() {"ResourceId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, COMUtils.VB2SQLString(msResourceId)}
                    curval((o + 3)) = New Object() {"ResourceId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, COMUtils.VB2SQLString(msResourceId)}
                    COMUtils.MainExecute(msUtility_ConnectionString, msUtility_ConnectionString, True, sCustinsertsql, New Object() {curval})

                    ' Second pass over the same table for the keys excluded from the Customer
                    ' insert; each non-blank one becomes its own row linked by sComp_ID.
                    For iArr = 0 To hCollection.Count - 1
                        arrValues = Split(hCollection.Item(hCollection.Keys(iArr)), "!")
                        z = LCase(hCollection.Keys(iArr))
                        If z = "billingofficeid" Then
                            If Len(Trim(arrValues(0))) > 0 Then
                                sCustinsertsql = "insert into CustomerBillingOffice(CustomerID, BillingOfficeID) values (?, ?)"
                                ' ReDim Preserve shrinks or grows curval to exactly the slots this
                                ' statement needs, and every slot is then overwritten.
                                ReDim Preserve curval(1)
                                curval(0) = New Object() {"CustomerID", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, COMUtils.VB2SQLString(sComp_ID)}
                                curval(1) = New Object() {"BillingOfficeID", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, COMUtils.VB2SQLString(arrValues(0))}
                                COMUtils.MainExecute(msUtility_ConnectionString, msUtility_ConnectionString, True, sCustinsertsql, New Object() {curval})
                            End If

                        ElseIf z = "customercode1" OrElse z = "customercode2" OrElse z = "customercode3" Then

                            If Len(Trim(arrValues(0))) > 0 Then
                                sCustinsertsql = "insert into UDFCode(EntityId, ItemName, Entity, UDFCode, UpdatedOn, UpdatedBy) values (?, ?, 'CUS', ?, GetDate(), ?)"
                                ReDim Preserve curval(3)
                                curval(0) = New Object() {"EntityId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, COMUtils.VB2SQLString(sComp_ID)}
                                ' Key names are restored to mixed case for ItemName. For example,
                                ' "customercode2" is stored as "CustomerCode2", and its size is
                                ' the key length, 13.
                                curval(1) = New Object() {"ItemName", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, Len(hCollection.Keys(iArr)), COMUtils.VB2SQLString(Replace(LCase(hCollection.Keys(iArr)), "customercode", "CustomerCode"))}
                                ' The code value itself is sent as a GUID, so a non-empty value
                                ' must be a valid GUID string.
                                curval(2) = New Object() {"UDFCode", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, COMUtils.VB2SQLString(arrValues(0))}
                                curval(3) = New Object() {"ResourceId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, COMUtils.VB2SQLString(msResourceId)}
                                COMUtils.MainExecute(msUtility_ConnectionString, msUtility_ConnectionString, True, sCustinsertsql, New Object() {curval})
                            End If

                        ElseIf z = "customertext1" OrElse z = "customertext2" OrElse z = "customertext3" Then

                            ' The type field of a customertext entry decides the target table:
                            ' nvarchar to UDFText, numeric to UDFNumber, date to UDFDate. A blank,
                            ' non-numeric or non-date value writes nothing.
                            valuetype = LCase(arrValues(2))
                            Select Case valuetype
                                Case LCase("NVarchar")
                                    If Len(Trim(arrValues(0))) > 0 Then
                                        sCustinsertsql = "insert into UDFText(EntityId, ItemName, Entity, UDFText, UpdatedOn, UpdatedBy) values (?, ?, 'CUS', ?, GetDate(), ?)"
                                        ReDim Preserve curval(3)
                                        curval(0) = New Object() {"EntityId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, COMUtils.VB2SQLString(sComp_ID)}
                                        curval(1) = New Object() {"ItemName", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, Len(hCollection.Keys(iArr)), COMUtils.VB2SQLString(Replace(LCase(hCollection.Keys(iArr)), "customertext", "CustomerText"))}
                                        ' The size is the length of the converted value, so the
                                        ' parameter is exactly as wide as the text sent.
                                        curval(2) = New Object() {"UDFText", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, Len(COMUtils.VB2SQLString(arrValues(0))), COMUtils.VB2SQLString(arrValues(0))}
                                        curval(3) = New Object() {"ResourceId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, COMUtils.VB2SQLString(msResourceId)}
                                        COMUtils.MainExecute(msUtility_ConnectionString, msUtility_ConnectionString, True, sCustinsertsql, New Object() {curval})
                                    End If

                                Case LCase("Numeric")
                                    If IsNumeric(Trim(arrValues(0))) Then
                                        sCustinsertsql = "insert into UDFNumber(EntityId, ItemName, Entity, UDFNumber, UpdatedOn, UpdatedBy) values (?, ?, 'CUS', ?, GetDate(), ?)"
                                        ReDim Preserve curval(3)
                                        curval(0) = New Object() {"EntityId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, COMUtils.VB2SQLString(sComp_ID)}
                                        curval(1) = New Object() {"ItemName", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, Len(hCollection.Keys(iArr)), COMUtils.VB2SQLString(Replace(LCase(hCollection.Keys(iArr)), "customertext", "CustomerText"))}
                                        ' The value goes through unconverted as the text from the
                                        ' table, with 28 as size and two extra elements, 28 and 4,
                                        ' after it, unlike the five-element entries elsewhere.
                                        curval(2) = New Object() {"UDFNumber", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 28, arrValues(0), 28, 4}
                                        curval(3) = New Object() {"ResourceId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, COMUtils.VB2SQLString(msResourceId)}
                                        COMUtils.MainExecute(msUtility_ConnectionString, msUtility_ConnectionString, True, sCustinsertsql, New Object() {curval})
                                    End If

                                Case LCase("Date")
                                    If IsDate(arrValues(0)) Then
                                        sCustinsertsql = "insert into UDFDate(EntityId, ItemName, Entity, UDFDate, UpdatedOn, UpdatedBy) values (?, ?, 'CUS', ?, GetDate(), ?)"
                                        ReDim Preserve curval(3)
                                        curval(0) = New Object() {"EntityId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, COMUtils.VB2SQLString(sComp_ID)}
                                        curval(1) = New Object() {"ItemName", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, Len(hCollection.Keys(iArr)), COMUtils.VB2SQLString(Replace(LCase(hCollection.Keys(iArr)), "customertext", "CustomerText"))}
                                        ' IsDate was checked just above, so CDate here converts a
                                        ' value already known to parse as a date.
                                        curval(2) = New Object() {"UDFDate", DataTypeEnum.adDate, ParameterDirectionEnum.adParamInput, 0, CDate(arrValues(0))}
                                        curval(3) = New Object() {"ResourceId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, COMUtils.VB2SQLString(msResourceId)}
                                        COMUtils.MainExecute(msUtility_ConnectionString, msUtility_ConnectionString, True, sCustinsertsql, New Object() {curval})
                                    End If

                                Case "Unknown"

                            End Select
                        End If
                    Next iArr

                    ' Because udtNew is passed ByRef, the caller sees the new id and the added
                    ' action on this row.
                    udtNew(iCount).sCustomerId = sComp_ID
                    udtNew(iCount).sAction = esAction.cpAdded

                    'Add the company element to the XML document.
                    newcomp = oXMLDoc.CreateElement("newcomp")
                    ' The name is converted with SQL2VBString before display, as in the error
                    ' element's custname attribute.
                    ctext = oXMLDoc.CreateTextNode(COMUtils.SQL2VBString(udtNew(iCount).sCustomerName))
                    newcomp.AppendChild(ctext)
                    oImportComp.AppendChild(newcomp)

                    'Increase the count of the companies inserted so far
                    ilCompCount = ilCompCount + 1
                End If

                '*******************************
                '   If has child(contacts)
                '*******************************

                If fIsContactEmpty(udtNew(iCount)) = False Then

                    ' Contacts are processed even when the customer failed, so their validation
                    ' errors are still reported.
                    For i = 0 To UBound(udtNew(iCount).stContacts)
                        html = oXMLDoc.CreateElement("contacterror")
                        html.SetAttribute("custname", COMUtils.SQL2VBString(udtNew(iCount).sCustomerName))
                        sCont_Name = GetFullName(udtNew(iCount).stContacts(i).sFirstName, udtNew(iCount).stContacts(i).sMiddleName, udtNew(iCount).stContacts(i).sLastName)
                        html.SetAttribute("contname", sCont_Name)

                        'then only do the validation and insert
                        hCollection = New Hashtable
                        ' Same validation as for the customer, but with the last argument True,
                        ' and it refills a fresh table for each contact.
                        If ValidateFields(udtNew(iCount).stContacts(i).asProperties, html, hCollection, iKeyIndex, sAttr, True, True) <> 0 Then
                            If html.ChildNodes.Count > 0 Then oErrorNode.AppendChild(html)
                        Else
                            ' Inserts only when the parent customer was inserted in this
                            ' iteration. Otherwise the contact is validated, but neither inserted
                            ' nor counted.
                            If sComp_ID <> vbNullString Then

                                'same as that in Customer
                                If hCollection.Contains(LCase("AvailableToAll")) Then
                                    ' Contacts always get AvailableToAll set to true, whatever
                                    ' value the import supplied.
                                    hCollection(LCase("AvailableToAll")) = "1!1!Boolean"
                                Else
                                    hCollection.Add(LCase("AvailableToAll"), "1!1!Boolean")
                                End If

                                sCont_ID = GetGUID()
                                ' Unlike the customer insert, every key goes into Contact and
                                ' curval is indexed directly by the key position, with no UDF keys
                                ' left out.
                                ReDim curval(hCollection.Count - 1)
                                sCustinsertsql = "("
                                qmarks = "("
                                For iArr = 0 To hCollection.Count - 1
                                    arrValues = Split(hCollection.Item(hCollection.Keys(iArr)), "!")
                                    sCustinsertsql = sCustinsertsql & hCollection.Keys(iArr) & ", "
                                    qmarks = qmarks & "?, "
                                    valuetype = LCase(arrValues(2))

                                    Select Case valuetype
                                        Case "id", "idlookup"
                                            curval(iArr) = New Object() {hCollection.Keys(iArr), DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, COMUtils.VB2SQLString(arrValues(0))}
                                        Case "nvarchar"
                                            curval(iArr) = New Object() {hCollection.Keys(iArr), DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, CShort(arrValues(1)), COMUtils.VB2SQLString(arrValues(0))}
                                        Case "ntext"
                                            curval(iArr) = New Object() {hCollection.Keys(iArr), DataTypeEnum.adLongVarWChar, ParameterDirectionEnum.adParamInput, CShort(arrValues(1)), COMUtils.VB2SQLString(arrValues(0))}
                                        Case "lookup/country", "lookup"
                                            curval(iArr) = New Object() {hCollection.Keys(iArr), DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, CShort(arrValues(1)), COMUtils.VB2SQLString(arrValues(0))}
                                        Case "boolean"
                                            If IsNumeric(arrValues(0)) Then iBoolVal = CShort(arrValues(0)) Else iBoolVal = 0
                                            curval(iArr) = New Object() {hCollection.Keys(iArr), DataTypeEnum.adBoolean, ParameterDirectionEnum.adParamInput, 1, iBoolVal}
                                        Case "varchar"
                                            curval(iArr) = New Object() {hCollection.Keys(iArr), DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, CShort(arrValues(1)), COMUtils.VB2SQLString(arrValues(0))}
                                        ' An unparseable date is sent as DBNull instead of raising
                                        ' an error, so the column is left empty for that contact.
                                        Case "date"
                                            If IsDate(arrValues(0)) Then
                                                dtTmp = CType(arrValues(0), Date)
                                            Else
                                                dtTmp = DBNull.Value
                                            End If
                                            curval(iArr) = New Object() {hCollection.Keys(iArr), DataTypeEnum.adDBTimeStamp, ParameterDirectionEnum.adParamInput, CShort(arrValues(1)), dtTmp}

                                    End Select
                                Next iArr

                                ' Five placeholders follow the validated columns, for CustomerId,
                                ' ContactId, CreatedBy, UpdatedBy and Name, while both timestamps
                                ' come from GetDate().
                                sCustinsertsql = sCustinsertsql & "CustomerId, ContactId, CreatedBy, CreatedOn, UpdatedBy, UpdatedOn,Name)"
                                qmarks = qmarks & "?, ?, ?, GetDate(), ?, GetDate(),?)"
                                sCustinsertsql = "INSERT INTO Contact " & sCustinsertsql & " VALUES " & qmarks

                                z = UBound(curval)
                                ReDim Preserve curval(z + 5)

                                curval((z + 1)) = New Object() {"CustomerId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, COMUtils.VB2SQLString(sComp_ID)}
                                ' This entry is labelled CustomerId but carries the new contact
                                ' GUID, which fills the ContactId placeholder because binding is
                                ' by position.
                                curval((z + 2)) = New Object() {"CustomerId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, COMUtils.VB2SQLString(sCont_ID)}
                                curval((z + 3)) = New Object() {"ResourceId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, COMUtils.VB2SQLString(msResourceId)}

                                curval((z + 4)) = New Object() {"ResourceId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, COMUtils.VB2SQLString(msResourceId)}
                                ' Name takes the full name built by GetFullName from the first,
                                ' middle and last name, declared as 255 wide characters.
                                curval((z + 5)) = New Object() {"Name", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 255, COMUtils.VB2SQLString(sCont_Name)}
                                COMUtils.MainExecute(msUtility_ConnectionString, msUtility_ConnectionString, True, sCustinsertsql, New Object() {curval})

                                ' Marks the contact inside the caller's array, so the action is
                                ' visible after return.
                                udtNew(iCount).stContacts(i).sAction = esAction.cpAdded

                                'Increment the contact count
                                ilContCount = CType(ilContCount + 1, Short)

                                'Add the element to importcont element in the XML doc.
                                newcont = oXMLDoc.CreateElement("importcont")
                                ctext = oXMLDoc.CreateTextNode(sCont_Name)
                                newcont.AppendChild(ctext)
                                ' Records which customer the contact belongs to, using the
                                ' customer name rather than its id.
                                newcont.SetAttribute("compname", COMUtils.SQL2VBString(udtNew(iCount).sCustomerName))
                                oImportCont.AppendChild(newcont)

                            End If 'compid <> vbNullString
                        End If
                    Next i
                End If 'Not fIsContactEmpty
            Next iCount
        End If
        ' The counts are written even when nothing was inserted, so an empty batch shows num="0"
        ' on both nodes. Both counters are Short, so a count past 32767 would overflow and reach
        ' the error handler.
        oImportComp.SetAttribute("num", CStr(ilCompCount))
        oImportCont.SetAttribute("num", CStr(ilContCount))

        'Should be at the end of the function.
        'if nothing went wrong then return 0.

        fInsertData = 0
        Exit Function

hell:
        ' Raises a fixed error number with the procedure name as source. The description joins the
        ' procedure name, the original description and the original error number with no
        ' separator, so callers must read the text to find the underlying error.
        Err.Raise(-2147221481, sPROC_NAME, sPROC_NAME & ": " & Err.Description & Err.Number)
        Exit Function

    End Function


End Module
End Namespace
