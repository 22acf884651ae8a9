' Inserts one customer from the module-level garCustomer array, then its billing offices,
' user-defined fields and contacts, as a series of parameterised SQL INSERTs. garCustomer holds
' values in row 0 and field names in row 1, one column per field, and garvCont holds one array of
' the same layout per contact. Each insert builds a column list, a matching run of ? markers and a
' parallel vCmd array of parameter descriptors, then passes them to COMUtils.MainExecute. A GUID
' made once for the customer links each later row back to it. garvCont is cleared at the end, and
' any error is re-raised with a fixed code.
Option Strict Off
Option Explicit On

Imports ADODB

Imports Albezo.GlobalSettings.ISecureStorage.MigratedCode
Imports Microsoft.VisualBasic.Compatibility

Namespace ExportImport
	Partial Module ExportUtility
#Region "InsertSingCustomer"
        ''' <summary>
        ''' Returns True once every insert has run. sResourceId is written as CreatedBy and
        ''' UpdatedBy on the customer and contact rows, while the UDF rows take UpdatedBy from the
        ''' module field msResourceId instead.
        ''' </summary>
        Public Function InsertSingCustomer(ByVal sResourceId As String) As Boolean
            ' Add the Customer

            'Criteria
            'We need to build 3 array variables
            'a variable array to add to the object
            'a command array to execute the SQL Statement
            'a variable to build the SQL statement
            'with a few support vars.

            'Define vars
            Dim sSql As String
            Dim sName As String = String.Empty
            Dim sId As String
            Dim lPos As Integer
            ' These receive the attribute metadata for the current field from fGetCustAttrByName
            ' or fGetContAttrByName; iAttrLen later sizes the parameter and sSourceDBDataType
            ' picks its ADO type.
            Dim iSourceDBDataLen As Integer
            Dim lSourceDBDataType As Boolean
            Dim iAttrLen As Integer
            Dim sSourceDBDataType As String = String.Empty
            Dim i As Short
            Dim j As Short
            Dim sLibField As String

            'Command array
            Dim vCmd As Object
            Dim iParamCount As Short
            Dim iLastCmd As Short
            Dim sFields As String
            Dim sValues As String
            Dim iVal As Short
            Dim vVal As Object

            'Support vars
            Dim sContactID As String
            Dim sFirstName As String = String.Empty
            Dim sLastName As String = String.Empty
            Dim sMiddleName As String = String.Empty

            ' Any runtime error below, including one raised inside a SQL call, jumps to
            ' InsertCustError_sing.
            On Error GoTo InsertCustError_sing

            'Do checks on fields
            'Get PosByName for field Qualified

            If UBound(garCustomer, 1) > 0 Then

                ' The enclosing test needs garCustomer to have both its value row and its name
                ' row; otherwise nothing is inserted, but garvCont is still cleared and True
                ' returned.
                Call subVarInit()


                Dim vQualified As Short
                ' GetPosByName returning 0 means the field was found and lPos is its column.
                ' SalesStatus decides Qualified: a blank or missing status becomes "N" with
                ' Qualified 1, "u" in any case gives Qualified 0, and any other value is kept and
                ' gives Qualified 1.
                If GetPosByName(garCustomer, "SalesStatus", lPos) = 0 Then
                    'If it is there, check it for a null value as well
                    If garCustomer(0, lPos) = "" OrElse IsDBNull(garCustomer(0, lPos)) = True OrElse IsNothing(garCustomer(0, lPos)) = True Then
                        garCustomer(0, lPos) = "N"
                        vQualified = 1
                    Else
                        Select Case LCase(garCustomer(0, lPos))
                            Case "u"
                                'Update
                                vQualified = 0
                            Case Else
                                vQualified = 1
                        End Select
                    End If
                Else
                    'If GetPosByName returns 1 then it was missing from the field list
                    'array - so we have to add it in and set it to N
                    ReDim Preserve garCustomer(1, UBound(garCustomer, 2) + 1)
                    'Set the values into the array
                    garCustomer(0, UBound(garCustomer, 2)) = "N"
                    ' The value and the name go into the new last column, so the loops below,
                    ' which run to UBound(garCustomer, 2), include it.
                    garCustomer(1, UBound(garCustomer, 2)) = "SalesStatus"
                    vQualified = 1
                End If

                'Do the Same for Qualified
                If GetPosByName(garCustomer, "Qualified", lPos) = 0 Then
                    ' Qualified is always overwritten from vQualified, whatever the source
                    ' supplied.
                    garCustomer(0, lPos) = vQualified
                Else
                    ReDim Preserve garCustomer(1, UBound(garCustomer, 2) + 1)
                    garCustomer(0, UBound(garCustomer, 2)) = vQualified
                    garCustomer(1, UBound(garCustomer, 2)) = "Qualified"
                End If

                'Do the Same for AllowEngagement - if null then 1
                If GetPosByName(garCustomer, "AllowEngagement", lPos) = 0 Then
                    ' Only a blank value is defaulted to 1; a supplied 0 is kept.
                    If garCustomer(0, lPos) = "" OrElse IsDBNull(garCustomer(0, lPos)) = True OrElse IsNothing(garCustomer(0, lPos)) = True Then
                        garCustomer(0, lPos) = 1
                    End If
                Else
                    ReDim Preserve garCustomer(1, UBound(garCustomer, 2) + 1)
                    garCustomer(0, UBound(garCustomer, 2)) = 1
                    garCustomer(1, UBound(garCustomer, 2)) = "AllowEngagement"
                End If
                'Do check for null on Customer_AvailableToAll
                If GetPosByName(garCustomer, "Customer_AvailableToAll", lPos) = 0 Then
                    If garCustomer(0, lPos) = "" OrElse IsDBNull(garCustomer(0, lPos)) = True OrElse IsNothing(garCustomer(0, lPos)) = True Then
                        garCustomer(0, lPos) = 1
                    End If
                Else
                    ReDim Preserve garCustomer(1, UBound(garCustomer, 2) + 1)
                    garCustomer(0, UBound(garCustomer, 2)) = 1
                    ' The column is appended without the prefix; once "customer_" is stripped
                    ' below, both forms give the column availabletoall.
                    garCustomer(1, UBound(garCustomer, 2)) = "AvailableToAll"
                End If

                ' Each vCmd element is itself an Object array of name, ADO type, direction, size
                ' and value, and the elements must follow the order of the ? markers in the
                ' statement being run.
                ReDim vCmd(0)

                'Build the command, the values and the parameters
                sFields = "("
                sValues = "("

                ' iParamCount counts only the fields that get a Customer column, so it indexes
                ' vCmd separately from i, which also walks the skipped UDF and billing office
                ' fields.
                iParamCount = 0
                'Cycle through the fields in the Customer files
                For i = 0 To CShort(UBound(garCustomer, 2))
                    sLibField = garCustomer(1, i)
                    ' Stripping the lower-cased "customer_" prefix turns a name such as
                    ' Customer_AvailableToAll into the column availabletoall.
                    sLibField = Replace(LCase(sLibField), "customer_", "")

                    Select Case LCase(garCustomer(1, i))
                        ' UDF and billing office values are not Customer columns; they go to their
                        ' own tables once the customer row exists.
                        Case "customercode1", "customercode2", "customercode3", "customertext1", "customertext2", "customertext3", "billingofficeid"
                            'Do nothing

                        Case Else
                            ' The type left in sSourceDBDataType selects the ADO parameter type
                            ' below, and iAttrLen becomes the parameter size.
                            fGetCustAttrByName(garCustomer(1, i), iSourceDBDataLen, lSourceDBDataType, iAttrLen, sSourceDBDataType, 0)

                            ReDim Preserve vCmd(iParamCount)

                            Select Case LCase(sSourceDBDataType)
                                Case "id", "idlookup"
                                    vCmd(iParamCount) = New Object() {sLibField, DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, COMUtils.VB2SQLString(garCustomer(0, i))}
                                Case "nvarchar"
                                    vCmd(iParamCount) = New Object() {sLibField, DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, iAttrLen, COMUtils.VB2SQLString(garCustomer(0, i))}
                                Case "ntext"
                                    vCmd(iParamCount) = New Object() {sLibField, DataTypeEnum.adLongVarWChar, ParameterDirectionEnum.adParamInput, iAttrLen, COMUtils.VB2SQLString(garCustomer(0, i))}
                                Case "lookup/country", "lookup"
                                    vCmd(iParamCount) = New Object() {sLibField, DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, iAttrLen, COMUtils.VB2SQLString(garCustomer(0, i))}
                                Case "boolean"
                                    If IsNumeric(garCustomer(0, i)) Then
                                        ' A numeric text such as "1" becomes 1; anything
                                        ' non-numeric, including a blank, becomes 0.
                                        iVal = CShort(garCustomer(0, i))
                                    Else
                                        iVal = 0
                                    End If
                                    vCmd(iParamCount) = New Object() {sLibField, DataTypeEnum.adBoolean, ParameterDirectionEnum.adParamInput, 1, iVal}

                            End Select

                            ' The column, its ? marker and vCmd(iParamCount) are added in the same
                            ' pass, which keeps the three aligned by position.
                            iParamCount = iParamCount + 1
                            sFields = sFields & sLibField & ", "
                            sValues = sValues & "?, "
                    End Select
                Next
                'Wrap up CustSQL string
                sFields = sFields & "CustomerId, CreatedBy, CreatedOn, UpdatedBy, UpdatedOn)"
                ' Only three of the five audit columns take markers; CreatedOn and UpdatedOn use
                ' the server's GetDate().
                sValues = sValues & "?, ?, GetDate(), ?, GetDate())"

                ' If the only data columns were salesstatus and qualified, this gives INSERT INTO
                ' Customer (salesstatus, qualified, CustomerId, CreatedBy, CreatedOn, UpdatedBy,
                ' UpdatedOn) VALUES (?, ?, ?, ?, GetDate(), ?, GetDate()).
                sSql = "INSERT INTO Customer " & sFields & " VALUES " & sValues

                'Get the id and pass the id
                sId = GetGUID()

                'Reset vCmdArray
                ReDim Preserve vCmd(iParamCount + 2)
                ' With four data columns iParamCount is 4, so slots 4, 5 and 6 feed the
                ' CustomerId, CreatedBy and UpdatedBy markers, and both audit slots carry
                ' sResourceId.
                vCmd(iParamCount + 0) = New Object() {"CustomerId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, vbNullString, COMUtils.VB2SQLString(sId)}
                vCmd(iParamCount + 1) = New Object() {"ResourceId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, vbNullString, COMUtils.VB2SQLString(sResourceId)}
                vCmd(iParamCount + 2) = New Object() {"ResourceId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, vbNullString, COMUtils.VB2SQLString(sResourceId)}

                ' The customer row is written first, so the rows below can refer to sId.
                COMUtils.MainExecute(msUtility_ConnectionString, msUtility_ConnectionString, True, sSql, vCmd)


                'Second add the billing office(s) if there are any
                For i = 0 To CShort(UBound(garCustomer, 2))
                    ' A second pass over the same columns writes the fields skipped above, each
                    ' only when it holds a usable value.
                    Select Case LCase(garCustomer(1, i))
                        Case "billingofficeid"

                            ' An empty billing office id is skipped; each non-empty
                            ' billingofficeid column adds one link row.
                            If Len(garCustomer(0, i)) > 0 Then
                                'Build command
                                sSql = "insert into CustomerBillingOffice(CustomerID, BillingOfficeID) values (?, ?)"
                                ' ReDim Preserve to the exact size drops the customer parameters
                                ' beyond the new bound, so only this statement's two parameters
                                ' are passed.
                                ReDim Preserve vCmd(1)
                                vCmd(0) = New Object() {"CustomerID", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, COMUtils.VB2SQLString(sId)}
                                vCmd(1) = New Object() {"BillingOfficeID", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, COMUtils.VB2SQLString(garCustomer(0, i))}

                                COMUtils.MainExecute(msUtility_ConnectionString, msUtility_ConnectionString, True, sSql, vCmd)

                            End If

                        'Third, add the UDF's if there are any
                        Case "customercode1", "customercode2", "customercode3"
                            If Len(garCustomer(0, i)) > 0 Then
                                ' Code UDFs are stored with Entity 'CUS', and the code value is
                                ' bound as a GUID.
                                sSql = "insert into UDFCode(EntityId, ItemName, Entity, UDFCode, UpdatedOn, UpdatedBy) values (?, ?, 'CUS', ?, GetDate(), ?)"
                                ReDim Preserve vCmd(3)
                                vCmd(0) = New Object() {"EntityId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, COMUtils.VB2SQLString(sId)}
                                ' Replace compares case-sensitively by default, so customercode1
                                ' becomes CustomerCode1 while a name in any other case is passed
                                ' as it stands; the size is the name's length.
                                vCmd(1) = New Object() {"ItemName", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, Len(garCustomer(1, i)), COMUtils.VB2SQLString(Replace(garCustomer(1, i), "customercode", "CustomerCode"))}
                                vCmd(2) = New Object() {"UDFCode", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, COMUtils.VB2SQLString(garCustomer(0, i))}
                                ' UpdatedBy here comes from msResourceId, not from the sResourceId
                                ' argument.
                                vCmd(3) = New Object() {"ResourceId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, COMUtils.VB2SQLString(msResourceId)}

                                COMUtils.MainExecute(msUtility_ConnectionString, msUtility_ConnectionString, True, sSql, vCmd)
                            End If

                        Case "customertext1", "customertext2", "customertext3"
                            ' The attribute type picks the target table: NVarchar goes to UDFText,
                            ' Numeric to UDFNumber and Date to UDFDate, and any other type writes
                            ' nothing.
                            fGetCustAttrByName(garCustomer(1, i), iSourceDBDataLen, lSourceDBDataType, iAttrLen, sSourceDBDataType, 0)
                            Select Case LCase(sSourceDBDataType)
                                ' sSourceDBDataType is lower-cased, so each case label is
                                ' lower-cased too for the comparison to match.
                                Case LCase("NVarchar")
                                    If Len(garCustomer(0, i)) > 0 Then
                                        sSql = "insert into UDFText(EntityId, ItemName, Entity, UDFText, UpdatedOn, UpdatedBy) values (?, ?, 'CUS', ?, GetDate(), ?)"
                                        ReDim Preserve vCmd(3)
                                        vCmd(0) = New Object() {"EntityId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, COMUtils.VB2SQLString(sId)}
                                        ' Lower-casing before Replace means the name always
                                        ' becomes CustomerText1, CustomerText2 or CustomerText3.
                                        vCmd(1) = New Object() {"ItemName", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, Len(garCustomer(1, i)), COMUtils.VB2SQLString(Replace(LCase(garCustomer(1, i)), "customertext", "CustomerText"))}
                                        ' The parameter size is the length of the converted text
                                        ' itself.
                                        vCmd(2) = New Object() {"UDFText", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, Len(COMUtils.VB2SQLString(garCustomer(0, i))), COMUtils.VB2SQLString(garCustomer(0, i))}
                                        vCmd(3) = New Object() {"ResourceId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, COMUtils.VB2SQLString(msResourceId)}
                                        COMUtils.MainExecute(msUtility_ConnectionString, msUtility_ConnectionString, True, sSql, vCmd)

                                    End If
                                Case LCase("Numeric")
                                    ' A non-numeric value, including a blank, is skipped rather
                                    ' than stored.
                                    If IsNumeric(garCustomer(0, i)) Then
                                        sSql = "insert into UDFNumber(EntityId, ItemName, Entity, UDFNumber, UpdatedOn, UpdatedBy) values (?, ?, 'CUS', ?, GetDate(), ?)"
                                        ReDim Preserve vCmd(3)
                                        vCmd(0) = New Object() {"EntityId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, COMUtils.VB2SQLString(sId)}
                                        vCmd(1) = New Object() {"ItemName", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, Len(garCustomer(1, i)), COMUtils.VB2SQLString(Replace(LCase(garCustomer(1, i)), "customertext", "CustomerText"))}
                                        ' This descriptor carries two extra elements, precision 28
                                        ' and scale 4, and passes the raw value without string
                                        ' conversion.
                                        vCmd(2) = New Object() {"UDFNumber", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 28, garCustomer(0, i), 28, 4}
                                        vCmd(3) = New Object() {"ResourceId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, COMUtils.VB2SQLString(msResourceId)}

                                        COMUtils.MainExecute(msUtility_ConnectionString, msUtility_ConnectionString, True, sSql, vCmd)
                                    End If

                                Case LCase("Date")
                                    ' A value that is not a date is skipped; a valid one is
                                    ' converted with CDate before binding.
                                    If IsDate(garCustomer(0, i)) Then
                                        sSql = "insert into UDFDate(EntityId, ItemName, Entity, UDFDate, UpdatedOn, UpdatedBy) values (?, ?, 'CUS', ?, GetDate(), ?)"
                                        ReDim Preserve vCmd(3)
                                        vCmd(0) = New Object() {"EntityId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, COMUtils.VB2SQLString(sId)}
                                        vCmd(1) = New Object() {"ItemName", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, Len(garCustomer(1, i)), COMUtils.VB2SQLString(Replace(LCase(garCustomer(1, i)), "customertext", "CustomerText"))}
                                        vCmd(2) = New Object() {"UDFDate", DataTypeEnum.adDate, ParameterDirectionEnum.adParamInput, 0, CDate(garCustomer(0, i))}
                                        vCmd(3) = New Object() {"ResourceId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, COMUtils.VB2SQLString(msResourceId)}

                                        COMUtils.MainExecute(msUtility_ConnectionString, msUtility_ConnectionString, True, sSql, vCmd)

                                    End If
                                Case "Unknown"
                                Case Else

                            End Select

                    End Select
                Next

                'Fourth - add the contacts
                'Cycle through the contacts
                If IsNothing(garvCont) = False Then
                    ' Each element of garvCont is a field array for one contact, laid out like
                    ' garCustomer, and becomes its own Contact row.
                    For j = 0 To CShort(UBound(garvCont, 1))
                        Dim vcArray As Object = garvCont(j)
                        ' A contact with fewer than two field columns is skipped.
                        If UBound(vcArray, 2) > 0 Then
                            ' vCmd and the name parts are reset per contact so values from the
                            ' previous contact cannot carry over.
                            ReDim vCmd(0)
                            sFirstName = String.Empty
                            sLastName = String.Empty
                            sMiddleName = String.Empty

                            'We need to take the Contact_AvailableToAll and make sure it is not null
                            If GetPosByName(vcArray, "Contact_AvailableToAll", lPos) = 0 Then
                                ' Contact_AvailableToAll is set to 1 whether or not it was
                                ' present, not only when blank.
                                vcArray(0, lPos) = 1
                            Else
                                ReDim Preserve vcArray(1, UBound(vcArray, 2) + 1)
                                vcArray(0, UBound(vcArray, 2)) = 1
                                vcArray(1, UBound(vcArray, 2)) = "Contact_AvailableToAll"
                            End If


                            sFields = "("
                            sValues = "("

                            'Cycle through the data
                            For i = 0 To CShort(UBound(vcArray, 2))
                                ' Contacts take their attribute metadata from the contact lookup,
                                ' which feeds the same type selection as for customers.
                                fGetContAttrByName(vcArray(1, i), iSourceDBDataLen, lSourceDBDataType, iAttrLen, sSourceDBDataType, 0)
                                sLibField = vcArray(1, i)
                                sLibField = Replace(LCase(sLibField), "contact_", "")

                                ' The name parts are matched against the raw field name, so only
                                ' columns named firstname, lastname or middlename, in any case,
                                ' feed the Name column.
                                If LCase(vcArray(1, i)) = "firstname" Then
                                    sFirstName = vcArray(0, i)
                                End If
                                If LCase(vcArray(1, i)) = "lastname" Then
                                    sLastName = vcArray(0, i)
                                End If
                                If LCase(vcArray(1, i)) = "middlename" Then
                                    sMiddleName = vcArray(0, i)
                                End If

                                ' vCmd is indexed by i here because every contact field gets a
                                ' column and a marker; unlike the customer loop, none are skipped.
                                ReDim Preserve vCmd(i)
                                Select Case LCase(sSourceDBDataType)
                                    Case "id", "idlookup"
                                        vCmd(i) = New Object() {sLibField, DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, COMUtils.VB2SQLString(vcArray(0, i))}
                                    Case "nvarchar"
                                        vCmd(i) = New Object() {sLibField, DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, iAttrLen, COMUtils.VB2SQLString(vcArray(0, i))}
                                    Case "ntext"
                                        vCmd(i) = New Object() {sLibField, DataTypeEnum.adLongVarWChar, ParameterDirectionEnum.adParamInput, iAttrLen, COMUtils.VB2SQLString(vcArray(0, i))}
                                    Case "lookup/country", "lookup"
                                        vCmd(i) = New Object() {sLibField, DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, iAttrLen, COMUtils.VB2SQLString(vcArray(0, i))}
                                    Case "boolean"
                                        If IsNumeric(vcArray(0, i)) Then
                                            iVal = CShort(vcArray(0, i))
                                        Else
                                            iVal = 0
                                        End If
                                        vCmd(i) = New Object() {sLibField, DataTypeEnum.adBoolean, ParameterDirectionEnum.adParamInput, 1, iVal}
                                    ' Contacts also accept varchar, bound as adVarChar with the
                                    ' attribute length.
                                    Case "varchar"
                                        vCmd(i) = New Object() {sLibField, DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, iAttrLen, COMUtils.VB2SQLString(vcArray(0, i))}

                                    Case "date"
                                        If IsDate(vcArray(0, i)) Then
                                            ' A value that is not a date is sent as DBNull rather
                                            ' than dropped.
                                            vVal = CDate(vcArray(0, i))
                                        Else
                                            vVal = DBNull.Value
                                        End If
                                        vCmd(i) = New Object() {sLibField, DataTypeEnum.adDBTimeStamp, ParameterDirectionEnum.adParamInput, iAttrLen, vVal}
                                End Select

                                sFields = sFields & sLibField & ", "
                                sValues = sValues & "?, "
                            Next
                            ' The full name built from the three parts fills the Contact Name
                            ' column.
                            sName = GetFullName(sFirstName, sMiddleName, sLastName)


                            ' Each contact gets its own GUID, while sId ties it to the customer
                            ' inserted above.
                            sContactID = GetGUID()
                            ' iLastCmd is the last data slot; with six contact fields it is 5, so
                            ' the five slots added below are 6 to 10.
                            iLastCmd = CShort(UBound(vCmd, 1))

                            sFields = sFields & "CustomerId, ContactId, CreatedBy, CreatedOn, UpdatedBy, UpdatedOn, Name)"
                            ' Five markers follow the data: CustomerId, ContactId, CreatedBy,
                            ' UpdatedBy and Name, in that order.
                            sValues = sValues & "?, ?, ?, GetDate(), ?, GetDate(),?)"

                            sSql = "INSERT INTO Contact " & sFields & " VALUES " & sValues


                            ReDim Preserve vCmd(iLastCmd + 5)
                            vCmd(iLastCmd + 1) = New Object() {"CustomerId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, COMUtils.VB2SQLString(sId)}
                            ' This slot carries the contact GUID and binds to the ContactId marker
                            ' by its position, since ? markers are filled in order.
                            vCmd(iLastCmd + 2) = New Object() {"CustomerId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, COMUtils.VB2SQLString(sContactID)}
                            vCmd(iLastCmd + 3) = New Object() {"ResourceId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, COMUtils.VB2SQLString(sResourceId)}
                            vCmd(iLastCmd + 4) = New Object() {"ResourceId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, COMUtils.VB2SQLString(sResourceId)}
                            ' Name is sent as a wide string with size 255.
                            vCmd(iLastCmd + 5) = New Object() {"Name", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 255, COMUtils.VB2SQLString(sName)}

                            ' One Contact row is written per qualifying entry of garvCont.
                            COMUtils.MainExecute(msUtility_ConnectionString, msUtility_ConnectionString, True, sSql, vCmd)
                        End If
                    Next
                End If

            End If

            ' Clearing garvCont means the next call inserts only the contacts loaded for its own
            ' customer; this also happens when no customer was inserted.
            garvCont = Nothing

            ' Reached only when every insert above ran without error.
            InsertSingCustomer = True
            Exit Function

InsertCustError_sing:
            InsertSingCustomer = False

            ' Err.Raise throws, so a caller gets an exception with code vbObjectError + 31 and the
            ' original number appended to the description instead of a False result, and this
            ' handler deletes none of the rows already written.
            Err.Raise(vbObjectError + 31, "<InsertSingCustomer>", "<InsertSingCustomer>: " & Err.Description & CStr(Err.Number))
        End Function
#End Region
    End Module
End Namespace
