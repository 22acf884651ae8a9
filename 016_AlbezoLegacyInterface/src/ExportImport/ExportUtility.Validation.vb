Option Strict Off
Option Explicit On
Imports System.Xml
Namespace ExportImport
Partial Friend Module ExportUtility

    '**********************************************************
    'Name   Function ValidateFields
    'Desc   Checks one customer (bContact False) or contact (bContact True) row against
    '       asCustomerFields / asContactFields and resolves its lookups in place: a lookup
    '       description becomes its code or id, a country its code (kept for
    '       ValidatePostalCode), a province its id.
    'In     asProp - row 0 values, row 1 field names; fields of the other kind are passed over
    '       oCErrNode - each failing field adds a child named after the failure, holding the
    '       field name: wrequired, wlength, wlookup (and wprovince, wpostal)
    '       hParameters - receives "value!size!type" under the column name (lower case,
    '       "customer_" / "contact_" dropped) for the insert
    '       iKeyIndex, sAttr - column and name of the first failing field
    '       bCheckRequired - mandatory fields must hold a value
    'Out    0 when every field passed, -1 otherwise
    '**********************************************************
    Public Function ValidateFields(ByRef asProp(,) As Object, ByRef oCErrNode As XmlElement, ByRef hParameters As Hashtable, ByRef iKeyIndex As Integer, ByRef sAttr As String, ByVal bCheckRequired As Boolean, ByVal bContact As Boolean) As Integer

        On Error GoTo ExitError

        Dim i As Integer
        Dim iFound As Integer
        Dim lPos As Integer
        Dim bFReq As Boolean
        Dim lFsize As Integer
        Dim sFtype As String = String.Empty
        Dim sName As String
        Dim sValue As String
        Dim sCode As String
        Dim sCodeType As String
        Dim sFailure As String
        Dim asFields(,) As Object

        ValidateFields = 0
        iKeyIndex = -1
        sAttr = String.Empty
        msCountryCode1 = vbNullString
        msCountryCode2 = vbNullString
        msCountryCode3 = vbNullString
        msBusCountryCode = vbNullString
        msHomeCountryCode = vbNullString
        msOtherCountryCode = vbNullString

        For i = 0 To UBound(asProp, 2)
            sName = Trim(COMUtils.SQL2VBString(asProp(1, i)))
            If bContact Then
                iFound = fGetContAttrByName(sName, lPos, bFReq, lFsize, sFtype)
            Else
                iFound = fGetCustAttrByName(sName, lPos, bFReq, lFsize, sFtype)
            End If

            If iFound = 0 Then
                sValue = Trim(COMUtils.SQL2VBString(fStripQuotes(COMUtils.SQL2VBString(asProp(0, i)))))
                sFailure = String.Empty

                If Len(sValue) = 0 Then
                    If bFReq And bCheckRequired Then sFailure = "wrequired"
                Else
                    Select Case LCase(sFtype)
                        Case "idlookup", "lookup", "udfcode"
                            sCodeType = sName
                            sCode = FindLookupCode(sValue, sCodeType)
                            If sCode = vbNullString Then sFailure = "wlookup" Else sValue = sCode
                        Case "lookup/country"
                            sCodeType = sName
                            sCode = FindLookupCode(sValue, sCodeType, True)
                            If sCode = vbNullString Then
                                sFailure = "wlookup"
                            Else
                                sValue = sCode
                                Select Case LCase(sName)
                                    Case "business1country" : msCountryCode1 = sCode
                                    Case "business2country" : msCountryCode2 = sCode
                                    Case "business3country" : msCountryCode3 = sCode
                                    Case "businesscountry" : msBusCountryCode = sCode
                                    Case "homecountry" : msHomeCountryCode = sCode
                                    Case "othercountry" : msOtherCountryCode = sCode
                                End Select
                            End If
                        Case "nvarchar", "varchar", "ntext"
                            If Len(sValue) > lFsize Then sFailure = "wlength"
                    End Select
                End If

                asProp(0, i) = sValue
                If sFailure <> String.Empty Then
                    AddFieldError(oCErrNode, sFailure, sName)
                    If ValidateFields = 0 Then
                        iKeyIndex = i
                        sAttr = sName
                    End If
                    ValidateFields = -1
                End If
                hParameters(Replace(Replace(LCase(sName), "customer_", ""), "contact_", "")) = sValue & "!" & lFsize & "!" & sFtype
            End If
        Next i

        ' A mandatory field missing from the row altogether fails as an empty one does.
        If bCheckRequired Then
            asFields = IIf(bContact, asContactFields, asCustomerFields)
            For i = 0 To UBound(asFields, 2)
                If asFields(2, i) AndAlso GetPosByName(asProp, asFields(0, i), lPos) <> 0 Then
                    AddFieldError(oCErrNode, "wrequired", asFields(0, i))
                    ValidateFields = -1
                End If
            Next i
        End If

        ' Province and postal code are checked against the countries found above.
        If ValidatePostalCode(asProp, hParameters, oCErrNode, bContact) <> 0 Then
            ValidateFields = -1
        End If

        Exit Function
ExitError:
        Err.Raise(vbObjectError + 17, "<ValidateFields>", "<ValidateFields>: " & Err.Description & Err.Number)

    End Function

    '**********************************************************
    'Name   Function fCheckHeader
    'Desc   Checks the header row of an import file: every column must name a customer or
    '       contact field (the titles "Middle Name", "Last Name" and "Source" as
    '       subSetFieldNames reads them), none may stand twice, and the mandatory customer
    '       fields must be there, as must the mandatory contact fields once any contact field
    '       is. Each fault adds invalidfield, duplicatefield or missingfield, holding the field
    '       name, to oErrorNode.
    'In     arrHeader - header row
    'Out    true if the header is valid
    '**********************************************************
    Public Function fCheckHeader(ByVal arrHeader As Object) As Boolean

        On Error GoTo ExitError

        Dim i As Integer
        Dim sName As String
        Dim asNames As Object
        Dim bContactFields As Boolean

        fCheckHeader = True
        asNames = arrHeader.Clone()

        For i = 0 To UBound(asNames)
            Select Case asNames(i)
                Case "Middle Name" : asNames(i) = "MiddleName"
                Case "Last Name" : asNames(i) = "LastName"
                Case "Source" : asNames(i) = "CampaignID"
            End Select
        Next i

        For i = 0 To UBound(asNames)
            sName = Trim(COMUtils.SQL2VBString(asNames(i)))
            If Not fFieldExists(sName) Then
                AddFieldError(oErrorNode, "invalidfield", sName)
                fCheckHeader = False
            ElseIf fDuplicates(sName, asNames) AndAlso fGetColumnPos(asNames, sName) = i + 1 Then
                AddFieldError(oErrorNode, "duplicatefield", sName)
                fCheckHeader = False
            End If
            If fIsContactField(sName) Then bContactFields = True
        Next i

        For i = 0 To UBound(asCustomerFields, 2)
            If asCustomerFields(2, i) AndAlso fGetColumnPos(asNames, asCustomerFields(0, i)) = 0 Then
                AddFieldError(oErrorNode, "missingfield", asCustomerFields(0, i))
                fCheckHeader = False
            End If
        Next i

        If bContactFields Then
            For i = 0 To UBound(asContactFields, 2)
                If asContactFields(2, i) AndAlso fGetColumnPos(asNames, asContactFields(0, i)) = 0 Then
                    AddFieldError(oErrorNode, "missingfield", asContactFields(0, i))
                    fCheckHeader = False
                End If
            Next i
        End If

        Exit Function
ExitError:
        Err.Raise(vbObjectError + 18, "<CheckHeader>", "<CheckHeader>: " & Err.Description & Err.Number)

    End Function

    '**********************************************************
    'Name   Function fValidQuestData
    'Desc   The rows whose customer name matches customers already there are not inserted:
    '       each valid one goes to the user under an importquest element, as a questcomp
    '       (custname) with a match per existing customer (id, name, deleted, address1-3,
    '       phone), its customerfields and one contactfields per valid contact. These hold the
    '       resolved values as "name!value?name!value", the form ImportSingleCustomer takes
    '       back once the user has chosen. Invalid rows go to oErrorNode as in fInsertData.
    'In     udtQ - the quest list
    'Out    number of customers offered
    '**********************************************************
    Public Function fValidQuestData(ByRef udtQ() As STRUCT_ROW) As Integer

        On Error GoTo ExitError

        Dim iCount As Integer
        Dim i As Integer
        Dim iKeyIndex As Integer
        Dim sAttr As String = String.Empty
        Dim hCollection As Hashtable
        Dim html As XmlElement
        Dim oQuestNode As XmlElement
        Dim oComp As XmlElement
        Dim oElement As XmlElement

        fValidQuestData = 0
        oQuestNode = oXMLDoc.CreateElement("importquest")
        oImportNode.AppendChild(oQuestNode)
        If fIsUDTEmpty(udtQ) Then Exit Function

        For iCount = 0 To UBound(udtQ)
            html = oXMLDoc.CreateElement("companyerror")
            html.SetAttribute("custname", COMUtils.SQL2VBString(udtQ(iCount).sCustomerName))
            hCollection = New Hashtable
            If ValidateFields(udtQ(iCount).asProperties, html, hCollection, iKeyIndex, sAttr, True, False) <> 0 Then
                If html.ChildNodes.Count > 0 Then oErrorNode.AppendChild(html)
            Else
                oComp = oXMLDoc.CreateElement("questcomp")
                oComp.SetAttribute("custname", COMUtils.SQL2VBString(udtQ(iCount).sCustomerName))
                For i = 0 To UBound(udtQ(iCount).asNamesList, 2)
                    If Not IsNothing(udtQ(iCount).asNamesList(0, i)) Then
                        oElement = oXMLDoc.CreateElement("match")
                        oElement.SetAttribute("id", udtQ(iCount).asNamesList(0, i))
                        oElement.SetAttribute("name", udtQ(iCount).asNamesList(1, i))
                        oElement.SetAttribute("deleted", udtQ(iCount).asNamesList(2, i))
                        oElement.SetAttribute("address1", udtQ(iCount).asNamesList(3, i))
                        oElement.SetAttribute("address2", udtQ(iCount).asNamesList(4, i))
                        oElement.SetAttribute("address3", udtQ(iCount).asNamesList(5, i))
                        oElement.SetAttribute("phone", udtQ(iCount).asNamesList(6, i))
                        oComp.AppendChild(oElement)
                    End If
                Next i
                oElement = oXMLDoc.CreateElement("customerfields")
                oElement.InnerText = JoinFields(udtQ(iCount).asProperties, False)
                oComp.AppendChild(oElement)

                If Not fIsContactEmpty(udtQ(iCount)) Then
                    For i = 0 To UBound(udtQ(iCount).stContacts)
                        html = oXMLDoc.CreateElement("contacterror")
                        html.SetAttribute("custname", COMUtils.SQL2VBString(udtQ(iCount).sCustomerName))
                        html.SetAttribute("contname", GetFullName(udtQ(iCount).stContacts(i).sFirstName, udtQ(iCount).stContacts(i).sMiddleName, udtQ(iCount).stContacts(i).sLastName))
                        If ValidateFields(udtQ(iCount).stContacts(i).asProperties, html, New Hashtable, iKeyIndex, sAttr, True, True) <> 0 Then
                            If html.ChildNodes.Count > 0 Then oErrorNode.AppendChild(html)
                        Else
                            oElement = oXMLDoc.CreateElement("contactfields")
                            oElement.InnerText = JoinFields(udtQ(iCount).stContacts(i).asProperties, True)
                            oComp.AppendChild(oElement)
                        End If
                    Next i
                End If

                oQuestNode.AppendChild(oComp)
                fValidQuestData = fValidQuestData + 1
            End If
        Next iCount
        oQuestNode.SetAttribute("num", CStr(fValidQuestData))

        Exit Function
ExitError:
        Err.Raise(vbObjectError + 19, "<ValidQuestData>", "<ValidQuestData>: " & Err.Description & Err.Number)

    End Function

    ' The customer (or contact) fields of a row as "name!value?name!value".
    Private Function JoinFields(ByVal asProp(,) As Object, ByVal bContact As Boolean) As String
        Dim i As Integer
        Dim asItems As New List(Of String)
        For i = 0 To UBound(asProp, 2)
            If fIsContactField(asProp(1, i)) = bContact Then
                asItems.Add(asProp(1, i) & "!" & COMUtils.SQL2VBString(asProp(0, i)))
            End If
        Next i
        Return String.Join("?", asItems)
    End Function

    Private Sub AddFieldError(ByVal oParent As XmlElement, ByVal sFailure As String, ByVal sName As String)
        Dim oChild As XmlElement = oXMLDoc.CreateElement(sFailure)
        oChild.AppendChild(oXMLDoc.CreateTextNode(sName))
        oParent.AppendChild(oChild)
    End Sub

End Module
End Namespace
