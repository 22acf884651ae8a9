' Imports customer and contact data into the database from two sources, exposed to COM through the
' Import class. ImportSingleCustomer reads one XML document and copies its customer and contact
' field lists into arrays held outside the method. It then updates an existing customer or inserts
' a new one, depending on whether a customer id was given. ImportFile takes a tab-separated text
' attachment, checks the header and each row, and looks up existing customers with the same
' upper-cased name. It sorts rows into a new-customer list and a possible-match list, then returns
' an XML report whose import element holds importcomp, importcont and a final errors element.
Option Strict Off
Option Explicit On

Imports System.Xml
Imports System.Xml.XPath

Namespace ExportImport
''' <summary>
''' AutoDual builds a dual COM interface from the public members, so reordering or changing their
''' signatures alters the layout that early-bound clients rely on.
''' </summary>
<System.Runtime.InteropServices.ProgId("CPExportImport.Import"), System.Runtime.InteropServices.ComVisible(True), System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual), System.Runtime.InteropServices.Guid("4a978255-720e-4175-8b91-5e81960385a7")> Public Class Import

  Inherits DBConnectedObject

  Private Const msOBJECT_NAME As String = "Albezo.CPExportImport.Import"

  Public Function ImportSingleCustomer(ByVal oDBConnection As String, ByRef sXmlDoc As String) _
                            As Boolean


    Dim oXMLDocSC As System.Xml.XmlDocument
    Dim oParentSC As System.Xml.XmlElement
    Dim oTempElement As System.Xml.XmlElement
    Dim i As Short
    Dim iCount As Short
    Dim j As Short

    Dim sRId As String = String.Empty
    Dim sCId As String = String.Empty
    Dim bDisDelCont As Boolean
    Dim bStarted As Boolean
    Dim avMultiCont, avMulti, avTemp As Object
    Dim avMultiContacts As Object = Nothing

    On Error GoTo ErrHandler

    oXMLDocSC = New System.Xml.XmlDocument

    oXMLDocSC.LoadXml(sXmlDoc)

    If Not oXMLDocSC Is Nothing Then

      oParentSC = oXMLDocSC.DocumentElement
      If oParentSC.HasChildNodes Then
        ' Every child of the root is cast to XmlElement, so a text or comment node between
        ' elements fails the cast and the whole call is raised as an error.
        For i = 0 To CShort(oParentSC.ChildNodes.Count - 1)
          oTempElement = CType(oParentSC.ChildNodes(i), System.Xml.XmlElement)
          Select Case oTempElement.Name

            Case "resourceid"
              sRId = oTempElement.InnerText

            Case "customerid"
              sCId = oTempElement.InnerText

            Case "discontact"
              bDisDelCont = Convert.ToBoolean(IIf(oTempElement.InnerText = "1", True, False))

            Case "customerfields"
              ' Fields arrive as "?"-separated pairs joined by "!". For "a!1?b!2",
              ' garCustomer(0,0) is "1" and garCustomer(1,0) is "a", so the part after "!" goes to
              ' row 0. A pair with no "!" has no avTemp(1) and raises.
              avMulti = Split(oTempElement.InnerText, "?")

              ReDim garCustomer(1, UBound(avMulti))

              For j = 0 To UBound(avMulti)
                avTemp = Split(avMulti(j).ToString(), "!")
                garCustomer(0, j) = avTemp(1)
                garCustomer(1, j) = avTemp(0)
              Next j

            Case "contactfields"
              avMultiCont = Split(oTempElement.InnerText, "?")

              ' An empty list is not parsed. avMultiContacts then keeps its earlier
              ' value, which is Nothing for the first contact.
              If Len(oTempElement.InnerText) > 0 Then
                ReDim avMultiContacts(1, UBound(avMultiCont))
                For j = 0 To UBound(avMultiCont)
                  avTemp = Split(avMultiCont(j).ToString(), "!")
                  avMultiContacts(0, j) = avTemp(1)
                  avMultiContacts(1, j) = avTemp(0)
                Next j
              End If
              ' Each contactfields element adds one slot to garvCont in document order; the first
              ' uses a plain ReDim, discarding entries left from an earlier call, and later ones
              ' keep earlier slots with Preserve.
              If bStarted Then
                ReDim Preserve garvCont(iCount)
              Else
                ReDim garvCont(iCount)
                bStarted = True
              End If

              garvCont(iCount) = avMultiContacts
              iCount = CShort(iCount + 1)
          End Select
        Next i

        ' A non-blank customerid selects the update path, which also takes the discontact flag; a
        ' blank or missing one inserts a new customer for the resource.
        If Len(Trim(sCId)) > 0 Then
          ImportSingleCustomer = UpdateSingCustomer(sRId, sCId, bDisDelCont)
        Else
          ImportSingleCustomer = InsertSingCustomer(sRId)
        End If
      End If
    End If

    oParentSC = Nothing
    oTempElement = Nothing
    Exit Function

ErrHandler:
    oParentSC = Nothing
    oTempElement = Nothing
    Err.Raise(vbObjectError + 2, "<ImportSingleCustomer>", "<ImportSingleCustomer>: " & Err.Description & Err.Number)

  End Function


  Public Function ImportFile(ByVal oDBConnection As String, ByVal sResourceId As String, ByVal sKmid As String, ByVal iMax As Short, ByVal bDisDelComp As Boolean, ByVal sIPaddr As String, ByVal sType As String) As String
    '================================================================================
    '   This routine is called from the file Import process
    '   It sets up the initial XML Objects to store records.
    '   These Records are prepared and sent to the InsertData routine
    '   one Record at a time to prevent the one big record bug.
    '================================================================================

    '*************************************************************************************
    Dim oERElement As System.Xml.XmlElement
    Dim sFirstLine, asArrHeaderRow, asCustRow As Object
    Dim sCustomerName As String
    Dim iCount As Integer
    Dim avNames As ADODB.Recordset
    Dim asNames, udtParamList(0) As Object
    Dim iNameCount As Short
    Dim bHeaderChecked As Boolean
    Dim iTotalCustomerCount As Integer
    Dim sSqlNames As String
    Dim instruct As System.Xml.XmlProcessingInstruction

    On Error GoTo ErrHandler

    msResourceId = sResourceId
    iMaxClose = iMax
    bDiscardDelComp = bDisDelComp

    GetResourceLanguage(msResourceId, mLanguage)

    subVarInit()

    oXMLDoc = New System.Xml.XmlDocument

    instruct = oXMLDoc.CreateProcessingInstruction("xml", " version=""1.0""")
    oXMLDoc.InsertBefore(CType(instruct, XmlNode), oXMLDoc.ChildNodes.Item(0))

    oImportNode = oXMLDoc.CreateElement("import")
    oXMLDoc.AppendChild(oImportNode)

    oImportComp = oXMLDoc.CreateElement("importcomp")
    oImportNode.AppendChild(oImportComp)

    oImportCont = oXMLDoc.CreateElement("importcont")
    oImportNode.AppendChild(oImportCont)

    ' Created detached and appended only at the end, so errors follows importcomp and importcont
    ' in the output.
    oErrorNode = oXMLDoc.CreateElement("errors")

    ' GetAttachmentValue deletes the attachment after reading it, so a second call with the same
    ' sKmid gets empty text and reports invalidfile.
    sFirstLine = GetAttachmentValue(sKmid)

    Dim asFileLines As String() = Split(sFirstLine.ToString, vbCr)
    'Check if we got the KMrecordset objects

    If sFirstLine.ToString = "" OrElse asFileLines.Length = 0 Then

      oERElement = oXMLDoc.CreateElement("invalidfile")
      oErrorNode.AppendChild(oERElement)

    Else

      ' Lines are split on vbCr alone, and each loses its first character; with CR LF line ends,
      ' this removes the LF that starts every line after the first.
      asArrHeaderRow = Split(Right(asFileLines(0), Len(asFileLines(0)) - 1), vbTab)

      Dim bIfAvail As Boolean
      ' A trailing tab in the header leaves an empty last name. It is dropped, and bIfAvail then
      ' makes each data row drop its own last cell, but only when that cell is empty.
      If asArrHeaderRow(UBound(asArrHeaderRow)) = "" Then
        ReDim Preserve asArrHeaderRow(UBound(asArrHeaderRow) - 1)
        bIfAvail = True
      End If

      If fCheckHeader(asArrHeaderRow) Then
        sSqlNames = "SELECT CustomerId , Name, Deleted, Business1Address, " & _
                    "Business1AddressLine2, Business1AddressLine3, MainPhone FROM Customer " & _
                    "WHERE UPPER(Name) = ? "

        If bDiscardDelComp Then

          sSqlNames = sSqlNames & " AND deleted=0"
        End If
        ' iCount is the 1-based data line number passed to fCheckRow, advanced for every line,
        ' whether rejected or not.
        iCount = 1
        For iTotalCustomerCount = 1 To UBound(asFileLines)
          asCustRow = Split(Trim(Right(asFileLines(iTotalCustomerCount), Len(asFileLines(iTotalCustomerCount)) - 1)), vbTab)

          ' Reset for each row to one empty column, so asNames(0,0) stays Nothing when no match is
          ' read; that test decides entry to the quest list below.
          asNames = New Object(6, 0) {}

          If bIfAvail Then

            If asCustRow(UBound(asCustRow)) = "" Then
              ReDim Preserve asCustRow(UBound(asCustRow) - 1)
            End If
          End If

          'check here and exit
          If fCheckRow(asArrHeaderRow, asCustRow, iCount) Then
            'Write the fields with name info
            subSetFieldNames(asCustRow, asArrHeaderRow)
            'Get the index of Name.
            'We need to check if there are any customers with the same name in the DB

            sCustomerName = asCustRow(0, fGetArrPosByName(asCustRow, "Name"))

            avNames = Nothing

            ' Rows with a blank name are skipped entirely. A name over 255 characters skips the
            ' lookup, so it has no matches and goes only to the new-customer list.
            If Len(Trim(sCustomerName)) <> 0 Then
              'Chek name lenght, it should not exceed 255, which is MAX number

              If Len(sCustomerName) <= 255 Then

                udtParamList(0) = New Object() {"p1", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 255, UCase(Trim(sCustomerName))}

                avNames = COMUtils.MainExecute(msConnectionString, msConnectionString, True, sSqlNames, _
                                               udtParamList)

                iNameCount = 0
                'Assign the values to the Array
                If Not avNames.EOF Then

                  While Not avNames.EOF
                    ' Matches grow along the second dimension because ReDim Preserve can resize
                    ' only the last one, which is why asNames is laid out (column, match).
                    ReDim Preserve asNames(6, iNameCount)
                    asNames(0, iNameCount) = avNames.Fields(0).Value.ToString
                    asNames(1, iNameCount) = avNames.Fields(1).Value.ToString
                    asNames(2, iNameCount) = avNames.Fields(2).Value.ToString
                    asNames(3, iNameCount) = avNames.Fields(3).Value.ToString
                    asNames(4, iNameCount) = avNames.Fields(4).Value.ToString
                    asNames(5, iNameCount) = avNames.Fields(5).Value.ToString
                    asNames(6, iNameCount) = avNames.Fields(6).Value.ToString
                    iNameCount = CShort(iNameCount + 1)
                    avNames.MoveNext()
                  End While

                End If

                avNames.Close()
                avNames = Nothing

                'Call Fuzzy Logic Function
                'iNameCount holds the count of Customers
                If fGetCloseNames(sCustomerName, asNames, iNameCount) = 0 Then GoTo Advance
              End If

              ' Reached only when fGetCloseNames returned nonzero or the lookup was skipped; a
              ' result of 0 jumps to Advance and keeps the row out of udtNewCList.
              If Not fIsUDTEmpty(udtNewCList) Then
                ' fIsUDTEmpty lets the first entry fill slot 0, and each later one grows the array
                ' by one, so three customers occupy indices 0 to 2.
                ReDim Preserve udtNewCList(UBound(udtNewCList) + 1)
              End If

              'Add to the new client list
              With udtNewCList(UBound(udtNewCList))
                .sCustomerName = sCustomerName
                .asProperties = asCustRow
              End With
Advance:

              ' Rows with at least one same-name customer go to udtQlist with their matches, even
              ' if they were also added as new.
              If Not IsNothing(asNames(0, 0)) Then
                If Not fIsUDTEmpty(udtQlist) Then
                  ReDim Preserve udtQlist(UBound(udtQlist) + 1)
                End If
                'Add to the Quest list
                With udtQlist(UBound(udtQlist))
                  .sCustomerName = sCustomerName
                  .asNamesList = asNames
                  .asProperties = asCustRow
                End With
              End If

              If Not (avNames Is Nothing) Then avNames.Close()
              avNames = Nothing
            End If
          End If

          iCount = iCount + 1
        Next iTotalCustomerCount

        '   From importxml.

        If fPrepareUDTs() Then
          ' fPrepareUDTs gates both steps, and new customers are inserted before the quest list is
          ' processed.
          fInsertData(udtNewCList)
          fValidQuestData(udtQlist)
        End If
      End If

    End If


    oImportNode.AppendChild(oErrorNode)
    ImportFile = oXMLDoc.InnerXml

    instruct = Nothing
    oImportNode = Nothing
    oImportComp = Nothing
    oImportCont = Nothing
    oErrorNode = Nothing

    oERElement = Nothing
    oXMLDoc = Nothing

    Exit Function

ErrHandler:
    instruct = Nothing
    oImportNode = Nothing
    oImportComp = Nothing
    oImportCont = Nothing
    oErrorNode = Nothing
    oERElement = Nothing
    oXMLDoc = Nothing

    If Not avNames Is Nothing Then
      If avNames.State = ADODB.ObjectStateEnum.adStateOpen Then avNames.Close()
      avNames = Nothing
    End If
    ' vbObjectError + 1 marks failures from ImportFile, with the original error number appended to
    ' the description.
    Err.Raise(vbObjectError + 1, "<ImportFile>", "<ImportFile>: " & Err.Description & Err.Number)

  End Function

End Class
End Namespace
