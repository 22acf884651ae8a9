Imports Albezo.Base.BusinessBase
Imports System.Runtime.Serialization
Imports Albezo.Base.BusinessBase.Interfaces
Imports Albezo.CommonServices.BO
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices.Enumerations

Partial Public Class ApiContact
   Inherits APIBase
   Implements IContactBase

   ''' <summary>
   ''' This function will get internal Ids for all the lookup fields for these group of properties
   ''' - Customer      Contact level
   ''' - BusinessAddress Group
   ''' - Home Address      Group
   ''' - Other Address     Group
   ''' </summary>
   ''' <param name="sXML">a string containing the field names and Names to be converted in the format Canonical format.  See ApiTransaction.GetInternalIds for sample format.  
   '''The name Id will be used to indicate that this is a select distinct.
   '''</param>
   ''' <returns>a dataset containing the internal id for the specified table and UserdefinedId or Names</returns>
   ''' <remarks></remarks>
   Private Function getInternalIds(ByVal sXML As String) As System.Data.DataSet
      Dim oStack As New System.Diagnostics.StackFrame
      Dim rsData As System.Data.DataSet = Nothing
      ' Errors are gathered on this clone during the call and merged into the shared mCPEx in the
      ' Finally block, so the logs get them whether the body finishes or throws.
      Dim oCPEx As ApiException = mCPEx.Clone()
      Dim oXmlDoc As New System.Xml.XmlDocument
      Dim oReturnDoc As New System.Xml.XmlDocument
      Dim oReturnElement As System.Xml.XmlElement
      Dim oNode As System.Xml.XmlNode

      Try

         oCPEx.SetSource(oStack)
         ' The frame is only needed to record the source location, so the reference is dropped
         ' right after SetSource has read it.
         oStack = Nothing

         'Create the output xml document
         oReturnDoc.LoadXml("<root></root>")

         'Read Xml string into xml document
         oXmlDoc.XmlResolver = Nothing
         ' Malformed input makes LoadXml throw, which goes to the Catch below; no lookup is sent
         ' and the function returns Nothing.
         oXmlDoc.LoadXml(sXML)

         '1. field getting its internal ID:This is a contact level field.
         '2. elements of the xml that is sent in.This is based on the xml from GetContactDetails
         '2.1   Sent: <contact><customer><id /><name /><userdefinedid /></customer></contact>
         '2.2   Return: <root><r tagname = 'customer' id = '11' name = 'cp test' userdefinedid = 'CP Tes' /><r name = 'SJ - Boston' userdefinedid = 'SJ - Bo' tagname = 'othercountry' /><r name = 'North' userdefinedid = 'North' tagname = 'otherprovince' /><r name = 'Alberta' userdefinedid = 'Alberta' tagname = 'otherworklocationgroup' /><r name = 'yyy111' userdefinedid = 'yyy111' tagname = 'otherworklocation' /></root>

         'Contact- Customer
         Dim sCustomerFullName As String = String.Empty
         ' Takes the first contact element anywhere in the input. When there is none, no r
         ' elements are built, the database is never called and the result is Nothing.
         Dim oCustNode As System.Xml.XmlNode = oXmlDoc.SelectSingleNode("//contact")
         If Not oCustNode Is Nothing Then
            ' The leading // makes this an absolute XPath search from the document root, not from
            ' oCustNode. The first customer element anywhere in the input matches, and the same
            ' holds for every lookup search below.
            oNode = oCustNode.SelectSingleNode("//customer")
            If Not oNode Is Nothing Then
               ' The element name, here always customer, becomes the tagname sent to the stored
               ' procedure unless a key field suffix is added below.
               sCustomerFullName = oNode.Name

               Dim sPKField As String = String.Empty

               ' An optional additionalinfo/pkfields/customer value is appended after a dot. For
               ' example, a value of abc gives the tagname customer.abc. SetInternalIds later
               ' splits on the dot to get customer back, so any suffix must come after the first
               ' dot.
               If Not oCustNode.SelectSingleNode("//additionalinfo/pkfields/customer") Is Nothing Then
                  sPKField = Trim(oCustNode.SelectSingleNode("//additionalinfo/pkfields/customer").InnerText)
               End If
               If sPKField <> "" Then
                  sCustomerFullName = sCustomerFullName & "." & sPKField
               End If


               ' Only element nodes are passed on, because setElement reads child elements such as
               ' id and name through Item.
               If oNode.NodeType = System.Xml.XmlNodeType.Element Then
                  oReturnElement = oReturnDoc.CreateElement("r")
                  setElement(oReturnElement, oNode, sCustomerFullName)
                  ' setElement writes attributes only when the node holds something to look up. An
                  ' element with no attributes is dropped, so the procedure never gets an empty r.
                  If oReturnElement.HasAttributes Then
                     oReturnDoc.DocumentElement.AppendChild(oReturnElement)
                  End If
               End If
            End If

            'Contacts
            'BusinessCountry ==>
            oNode = oCustNode.SelectSingleNode("//businesscountry")
            ' Each reference below follows the customer pattern, but without a key suffix: the
            ' element name itself, such as businesscountry, is the tagname. A missing element
            ' simply adds nothing.
            If Not oNode Is Nothing Then
               If oNode.NodeType = System.Xml.XmlNodeType.Element Then
                  oReturnElement = oReturnDoc.CreateElement("r")
                  setElement(oReturnElement, oNode)
                  If oReturnElement.HasAttributes Then
                     oReturnDoc.DocumentElement.AppendChild(oReturnElement)
                  End If
               End If
            End If

            'BusinessProvince ==> 
            oNode = oCustNode.SelectSingleNode("//businessprovince")
            If Not oNode Is Nothing Then
               If oNode.NodeType = System.Xml.XmlNodeType.Element Then
                  oReturnElement = oReturnDoc.CreateElement("r")
                  setElement(oReturnElement, oNode)
                  If oReturnElement.HasAttributes Then
                     oReturnDoc.DocumentElement.AppendChild(oReturnElement)
                  End If
               End If
            End If

            'BusinessWorkLocationGroup ==> 
            oNode = oCustNode.SelectSingleNode("//businessworklocationgroup")
            If Not oNode Is Nothing Then
               If oNode.NodeType = System.Xml.XmlNodeType.Element Then
                  oReturnElement = oReturnDoc.CreateElement("r")
                  setElement(oReturnElement, oNode)
                  If oReturnElement.HasAttributes Then
                     oReturnDoc.DocumentElement.AppendChild(oReturnElement)
                  End If
               End If
            End If

            'BusinessWorkLocation ==> 
            oNode = oCustNode.SelectSingleNode("//businessworklocation")
            If Not oNode Is Nothing Then
               If oNode.NodeType = System.Xml.XmlNodeType.Element Then
                  oReturnElement = oReturnDoc.CreateElement("r")
                  setElement(oReturnElement, oNode)
                  If oReturnElement.HasAttributes Then
                     oReturnDoc.DocumentElement.AppendChild(oReturnElement)
                  End If
               End If
            End If

            'ContactType ==> 
            oNode = oCustNode.SelectSingleNode("//contacttype")
            ' The contact type follows the same pattern. Without a country or worklocationgroup in
            ' its name, it is sent for lookup only when it has no id.
            If Not oNode Is Nothing Then
               If oNode.NodeType = System.Xml.XmlNodeType.Element Then
                  oReturnElement = oReturnDoc.CreateElement("r")
                  setElement(oReturnElement, oNode)
                  If oReturnElement.HasAttributes Then
                     oReturnDoc.DocumentElement.AppendChild(oReturnElement)
                  End If
               End If
            End If

            'HomeCountry ==>
            oNode = oCustNode.SelectSingleNode("//homecountry")
            ' The home address group repeats the business address lookups, with tagnames prefixed
            ' home.
            If Not oNode Is Nothing Then
               If oNode.NodeType = System.Xml.XmlNodeType.Element Then
                  oReturnElement = oReturnDoc.CreateElement("r")
                  setElement(oReturnElement, oNode)
                  If oReturnElement.HasAttributes Then
                     oReturnDoc.DocumentElement.AppendChild(oReturnElement)
                  End If
               End If
            End If

            'HomeProvince ==> 
            oNode = oCustNode.SelectSingleNode("//homeprovince")
            If Not oNode Is Nothing Then
               If oNode.NodeType = System.Xml.XmlNodeType.Element Then
                  oReturnElement = oReturnDoc.CreateElement("r")
                  setElement(oReturnElement, oNode)
                  If oReturnElement.HasAttributes Then
                     oReturnDoc.DocumentElement.AppendChild(oReturnElement)
                  End If
               End If
            End If

            'HomeWorkLocationGroup ==> 
            oNode = oCustNode.SelectSingleNode("//homeworklocationgroup")
            If Not oNode Is Nothing Then
               If oNode.NodeType = System.Xml.XmlNodeType.Element Then
                  oReturnElement = oReturnDoc.CreateElement("r")
                  setElement(oReturnElement, oNode)
                  If oReturnElement.HasAttributes Then
                     oReturnDoc.DocumentElement.AppendChild(oReturnElement)
                  End If
               End If
            End If

            'HomeWorkLocation ==> 
            oNode = oCustNode.SelectSingleNode("//homeworklocation")
            If Not oNode Is Nothing Then
               If oNode.NodeType = System.Xml.XmlNodeType.Element Then
                  oReturnElement = oReturnDoc.CreateElement("r")
                  setElement(oReturnElement, oNode)
                  If oReturnElement.HasAttributes Then
                     oReturnDoc.DocumentElement.AppendChild(oReturnElement)
                  End If
               End If
            End If

            'OtherCountry ==>
            oNode = oCustNode.SelectSingleNode("//othercountry")
            ' The other address group repeats the same lookups, with tagnames prefixed other.
            If Not oNode Is Nothing Then
               If oNode.NodeType = System.Xml.XmlNodeType.Element Then
                  oReturnElement = oReturnDoc.CreateElement("r")
                  setElement(oReturnElement, oNode)
                  If oReturnElement.HasAttributes Then
                     oReturnDoc.DocumentElement.AppendChild(oReturnElement)
                  End If
               End If
            End If

            'OtherProvince ==> 
            oNode = oCustNode.SelectSingleNode("//otherprovince")
            If Not oNode Is Nothing Then
               If oNode.NodeType = System.Xml.XmlNodeType.Element Then
                  oReturnElement = oReturnDoc.CreateElement("r")
                  setElement(oReturnElement, oNode)
                  If oReturnElement.HasAttributes Then
                     oReturnDoc.DocumentElement.AppendChild(oReturnElement)
                  End If
               End If
            End If

            'OtherWorkLocationGroup ==> 
            oNode = oCustNode.SelectSingleNode("//otherworklocationgroup")
            If Not oNode Is Nothing Then
               If oNode.NodeType = System.Xml.XmlNodeType.Element Then
                  oReturnElement = oReturnDoc.CreateElement("r")
                  setElement(oReturnElement, oNode)
                  If oReturnElement.HasAttributes Then
                     oReturnDoc.DocumentElement.AppendChild(oReturnElement)
                  End If
               End If
            End If

            'OtherWorkLocation ==> 
            oNode = oCustNode.SelectSingleNode("//otherworklocation")
            If Not oNode Is Nothing Then
               If oNode.NodeType = System.Xml.XmlNodeType.Element Then
                  oReturnElement = oReturnDoc.CreateElement("r")
                  setElement(oReturnElement, oNode)
                  If oReturnElement.HasAttributes Then
                     oReturnDoc.DocumentElement.AppendChild(oReturnElement)
                  End If
               End If
            End If


            'get contactcode no.1 ==> 
            oNode = oCustNode.SelectSingleNode("//contactcode1")
            ' The three contact code references use the same pattern. Their tagnames contactcode1
            ' to contactcode3 match the cases in SetInternalIds.
            If Not oNode Is Nothing Then
               If oNode.NodeType = System.Xml.XmlNodeType.Element Then
                  oReturnElement = oReturnDoc.CreateElement("r")
                  setElement(oReturnElement, oNode)
                  If oReturnElement.HasAttributes Then
                     oReturnDoc.DocumentElement.AppendChild(oReturnElement)
                  End If
               End If
            End If

            'get contactcode no.2 ==> 
            oNode = oCustNode.SelectSingleNode("//contactcode2")
            If Not oNode Is Nothing Then
               If oNode.NodeType = System.Xml.XmlNodeType.Element Then
                  oReturnElement = oReturnDoc.CreateElement("r")
                  setElement(oReturnElement, oNode)
                  If oReturnElement.HasAttributes Then
                     oReturnDoc.DocumentElement.AppendChild(oReturnElement)
                  End If
               End If
            End If

            'get contactcode no.3 ==> 
            oNode = oCustNode.SelectSingleNode("//contactcode3")
            If Not oNode Is Nothing Then
               If oNode.NodeType = System.Xml.XmlNodeType.Element Then
                  oReturnElement = oReturnDoc.CreateElement("r")
                  setElement(oReturnElement, oNode)
                  If oReturnElement.HasAttributes Then
                     oReturnDoc.DocumentElement.AppendChild(oReturnElement)
                  End If
               End If
            End If


         End If


         ' The database is called only when at least one reference needs an id. Otherwise rsData
         ' stays Nothing, which SetInternalIds accepts as no work.
         If oReturnDoc.SelectNodes("//r").Count > 0 Then
            ' The shared lookup object is pointed at this object's connection before every call,
            ' so it runs against the current session.
            _oLookup.CPConnection = mCPCon

            Dim oParamArray As New ArrayList
            ' The whole r list goes to the procedure as one XML string, so every reference is
            ' resolved in a single round trip. The current login user id is sent alongside.
            oParamArray.Add(New CPDBParameter("@XMLString", DbType.String, oReturnDoc.OuterXml))
            oParamArray.Add(New CPDBParameter("@ResourceId", DbType.String, mCPCon.LoginUser.UserId))

            ' SetInternalIds reads the tagname and id columns of the first returned table, so the
            ' procedure's result must keep those column names.
            rsData = _oLookup.executeDataSet("API_GetIdsForContact", oParamArray, System.Data.CommandType.StoredProcedure)

         End If

      Catch ex As Exception
         ' The exception is not rethrown. The caller sees only a Nothing or partial result, plus
         ' whatever the merged mCPEx records.
         oCPEx.CopyError(ex, True)
      Finally
         ' The local errors are merged and the logs written on every path, success included,
         ' before the clone is disposed.
         mCPEx.CopyError(oCPEx, False)
         mCPEx.WriteLogs(False)
         oCPEx.Dispose()
      End Try
      Return rsData
   End Function

   ''' <summary>
   ''' Loads a contact element (CreateByXML, UpdateByXML) into this object: its fields through the
   ''' property metadata, ids for references given only by name or user-defined id, and the
   ''' bypassmetadatacheck setting. With bNotInitialize False the object is reset first. Returns 0,
   ''' -7 for an invalid contact id, -9 when the XML cannot be read.
   ''' </summary>
   Public Function SetPropertiesByXML(ByVal sXML As String, Optional ByVal bNotInitialize As Boolean = True) As Integer
      Dim oCPEx As ApiException = mCPEx.Clone()
      ' The result starts at -9, so any exception thrown before the final assignment leaves -9 as
      ' the return value.
      Dim iRet As Integer = -9
      Dim dsIds As System.Data.DataSet = Nothing
      Dim xDoc As XElement
      Dim sContactId As String = String.Empty

      Try
         oCPEx.SetSource(New System.Diagnostics.StackFrame)

         ' A root wrapper is stripped, so the contact element itself becomes the parsed root. For
         ' example, <root><contact>...</contact></root> becomes <contact>...</contact>, and the
         ' Element calls below then look at the contact's own children. The test also matches a
         ' closing </root>, because that text contains /root past index 0.
         If sXML.LastIndexOf("/root") > 0 Then
            sXML = sXML.Replace("<root>", String.Empty)
            sXML = sXML.Replace("</root>", String.Empty)
         End If

         ' Parse throws if the cleaned text is not well-formed or still has more than one
         ' top-level element. The Catch then returns -9.
         xDoc = XElement.Parse(COMUtility.CleanXMLString(sXML))

         ' Ids are resolved from the same cleaned XML before the object is reset or filled. The
         ' results are applied only after xmlNodeToEntity, so if the entity mapping writes these
         ' Id properties, the looked-up ids replace those values.
         dsIds = getInternalIds(xDoc.ToString)

         ' With the default True, the existing values are kept and only the fields in the XML are
         ' changed. Passing False resets the object first.
         If Not bNotInitialize Then
            initial()
         End If

         ' Element looks only at direct children of the parsed root, so a contactid nested deeper
         ' is not seen here.
         If Not xDoc.Element("contactid") Is Nothing Then
            sContactId = Trim(xDoc.Element("contactid").Value)
            ' An empty or whitespace-only contactid counts as absent. Only a non-empty value is
            ' checked with IsValidId.
            If sContactId.Length > 0 AndAlso Not COMUtility.IsValidId(sContactId, False) Then
               iRet = -7
               oCPEx.SetError(iRet, "Invalid ContactId.", True, "")
            End If
         End If

         If Not xDoc.Element("bypassmetadatacheck") Is Nothing Then
            Dim sCheck As String = xDoc.Element("bypassmetadatacheck").Value
            ' Numeric text is mapped by code (1 or 2), and other text by the enum member name. The
            ' element is then removed, so xmlNodeToEntity does not see it as a contact field.
            Me.BypassMetadataCheck = BypassMetadataCheckConvert(sCheck, IsNumeric(sCheck))
            xDoc.Element("bypassmetadatacheck").Remove()
         End If

         ' The XElement is turned into an XmlNode through a reader, because xmlNodeToEntity takes
         ' an XmlNode.
         xmlNodeToEntity(New System.Xml.XmlDocument().ReadNode(xDoc.CreateReader()), False)

         SetInternalIds(dsIds)

         ' The trimmed contact id is assigned after the entity mapping, so it replaces any value
         ' that mapping wrote.
         If sContactId.Length > 0 Then ContactId = sContactId

         iRet = 0
      Catch ex As Exception
         ' Exceptions are not rethrown. The caller learns of failure only through the return code
         ' and the merged mCPEx.
         oCPEx.CopyError(ex, False)
      Finally
         mCPEx.CopyError(oCPEx, False)
         mCPEx.WriteLogs(False)
         oCPEx.Dispose()
      End Try

      Return iRet
   End Function

   ''' <summary>
   ''' setup an element node attributes with values 
   ''' </summary>
   ''' <param name="oNode">element node</param>
   ''' <param name="xmlNodeItem">xml node</param>
   ''' <remarks></remarks>
   Private Sub setElement(ByRef oNode As System.Xml.XmlElement, _
   ByVal xmlNodeItem As System.Xml.XmlNode, _
   Optional ByVal sTagName As String = "")

      Dim sId As String = String.Empty
      Dim sName As String = String.Empty
      Dim sFirstName As String = String.Empty
      Dim sLastName As String = String.Empty
      Dim sMiddleName As String = String.Empty
      Dim sUserdefinedId As String = String.Empty
      Dim bSetElement As Boolean
      ' A new lookup object is made per call. It is used only to build a full name when a first
      ' name is given without a last name.
      Dim oLookup As New ApiLookup

      ' The customer call passes a composite tagname such as customer.abc. Every other reference
      ' defaults to its element name.
      If sTagName = "" Then
         sTagName = xmlNodeItem.Name
      End If

      'BugID:31287 Country/WLG/WL multi-select
      If (xmlNodeItem.SelectSingleNode("id") IsNot Nothing) Then sId = Trim(xmlNodeItem.Item("id").InnerText)
      ' These reads use relative names, so only direct children of the reference element count.
      ' Each value is trimmed, and a missing child leaves an empty string.
      If (xmlNodeItem.SelectSingleNode("name") IsNot Nothing) Then sName = Trim(xmlNodeItem.Item("name").InnerText)
      If (xmlNodeItem.SelectSingleNode("firstname") IsNot Nothing) Then sFirstName = Trim(xmlNodeItem.Item("firstname").InnerText)
      If (xmlNodeItem.SelectSingleNode("lastname") IsNot Nothing) Then sLastName = Trim(xmlNodeItem.Item("lastname").InnerText)
      If (xmlNodeItem.SelectSingleNode("middlename") IsNot Nothing) Then sMiddleName = Trim(xmlNodeItem.Item("middlename").InnerText)
      If (xmlNodeItem.SelectSingleNode("userdefinedid") IsNot Nothing) Then sUserdefinedId = Trim(xmlNodeItem.Item("userdefinedid").InnerText)
      ' With a first name but no last name, the lookup's GetFullName builds the name to search by,
      ' from first, middle and empty last name. When both first and last are given, they are sent
      ' separately instead.
      If sFirstName <> "" AndAlso sLastName = "" Then
         'To be consistent with other lookup object for Resource
         oLookup.CPConnection = mCPCon
         sName = oLookup.GetFullName(sFirstName, sMiddleName, sLastName)
      End If

      If sTagName = "" Then
         sTagName = xmlNodeItem.Name
      End If

      'BugID:31287 Country/WLG/WL multi-select
      If sId.Length > 0 And (sTagName.IndexOf("country") <> -1 Or sTagName.IndexOf("worklocationgroup") <> -1) Then
         bSetElement = True
      End If
      ' Any other reference that already has an id gets no attributes. getInternalIds then drops
      ' its empty r, so its id is left as given.
      If (sId.Length > 0 And bSetElement = False) Then
         'Skip this scenario
      Else
         ' Without an id, attributes are written only when there is a name, a user-defined id, or
         ' both a first and a last name. For example, a customer with only the name cp test gives
         ' tagname customer, name cp test and every other attribute empty.
         If sName.Length > 0 Or sUserdefinedId.Length > 0 Or (sFirstName.Length > 0 And sLastName.Length > 0) Or bSetElement = True Then
            ' All six attributes are always written together, with empty strings where nothing was
            ' given, so each r sent to the procedure has the same shape.
            oNode.SetAttribute("tagname", sTagName)
            oNode.SetAttribute("id", sId)
            oNode.SetAttribute("name", sName)
            oNode.SetAttribute("firstname", sFirstName)
            oNode.SetAttribute("lastname", sLastName)
            oNode.SetAttribute("userdefinedid", sUserdefinedId)
         End If
      End If
   End Sub

   ''' <summary>
   ''' extract the dataset ids into the name ids for the object.
   ''' </summary>
   ''' <param name="dsIds">a dataset containing all the internal id</param>
   ''' <remarks></remarks>
   Private Sub SetInternalIds(ByVal dsIds As System.Data.DataSet)
      Dim oCpEx As ApiException = mCPEx.Clone()
      Dim iId As String = String.Empty
      Dim sTagName As String = String.Empty

      Try
         Dim iRow As Int16

         ' A Nothing dataset, no tables, or an empty first table leaves every Id untouched. This
         ' is the normal outcome when getInternalIds sent no lookup or failed.
         If Not dsIds Is Nothing Then
            If dsIds.Tables.Count > 0 Then
               If dsIds.Tables(0).Rows.Count > 0 Then
                  'Read Ids into temp table
                  With dsIds.Tables(0)
                     For iRow = 0 To .Rows.Count - 1
                        ' The tagname is lowercased and cut at the first dot. For example,
                        ' Customer.abc becomes customer, matching the Case labels below.
                        sTagName = .Rows(iRow).Item("tagname").ToString().ToLower
                        sTagName = sTagName.Split("."c)(0)
                        iId = .Rows(iRow).Item("id").ToString()
                        ' The id column can hold the markers multirow (duplicate matches) or norow
                        ' (no match). Each gives a warning, -11 or -10, leaves that property's Id
                        ' unchanged, and the loop carries on with the next row.
                        If iId = "multirow" Then
                           oCpEx.SetWarnings(-11, "Can't get internal id for [" & sTagName & "] because duplicate name/userdefinedid exists in Albezo")
                        ElseIf iId = "norow" Then
                           oCpEx.SetWarnings(-10, "Can't get internal id for [" & sTagName & "] because name/userdefinedid doesn't exist in Albezo")
                        Else
                           ' The cases list the same tagnames that getInternalIds can send. A row
                           ' with any other tagname is ignored without a warning.
                           Select Case sTagName
                              Case "customer"
                                 ' The id is assigned as the string returned by the procedure,
                                 ' with no further validation here.
                                 Customer.Id = iId
                              Case "businesscountry"
                                 BusinessCountry.Id = iId
                              Case "businessprovince"
                                 BusinessProvince.Id = iId
                              Case "businessworklocationgroup"
                                 BusinessWorkLocationGroup.Id = iId
                              Case "businessworklocation"
                                 BusinessWorkLocation.Id = iId
                              Case "contacttype"
                                 ContactType.Id = iId
                              Case "homecountry"
                                 HomeCountry.Id = iId
                              Case "homeprovince"
                                 HomeProvince.Id = iId
                              Case "homeworklocationgroup"
                                 HomeWorkLocationGroup.Id = iId
                              Case "homeworklocation"
                                 HomeWorkLocation.Id = iId
                              Case "othercountry"
                                 OtherCountry.Id = iId
                              Case "otherprovince"
                                 OtherProvince.Id = iId
                              Case "otherworklocationgroup"
                                 OtherWorkLocationGroup.Id = iId
                              Case "otherworklocation"
                                 OtherWorkLocation.Id = iId
                              Case "contactcode1"
                                 ContactCode1.Id = iId
                              Case "contactcode2"
                                 ContactCode2.Id = iId
                              Case "contactcode3"
                                 ContactCode3.Id = iId
                           End Select
                        End If
                     Next
                  End With
               End If

            End If
         End If
      Catch oEx As Exception
         ' An exception stops the loop, so rows after the failing one are not applied. Ids already
         ' set stay set.
         oCpEx.CopyError(oEx, True)
      Finally
         mCPEx.CopyError(oCpEx, False)
         mCPEx.WriteLogs(False)
         oCpEx.Dispose()
      End Try
   End Sub

   ''' <summary>
   ''' Legacy compatibility
   ''' </summary>
   ''' <param name="oSwitchSetting"></param>
   ''' <param name="bisInputNumeric"></param>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Private Function BypassMetadataCheckConvert(ByVal oSwitchSetting As Object, ByVal bisInputNumeric As Boolean) As Albezo.Base.UIBase.CPMetadataCheck
      ' When the caller has judged the text numeric, 1 gives Disabled, 2 gives Enabled and any
      ' other text gives the default. For example, 01 is numeric but does not equal 1, so it falls
      ' to the default.
      If bisInputNumeric Then
         Select Case CType(oSwitchSetting, String)
            Case "1"
               Return Albezo.Base.UIBase.CPMetadataCheck.BypassMetadataCheck_Disabled
            Case "2"
               Return Albezo.Base.UIBase.CPMetadataCheck.BypassMetadataCheck_Enabled
            Case Else
               Return Albezo.Base.UIBase.CPMetadataCheck.DefaultBypassMetadataCheck
         End Select
      Else
         ' Non-numeric text must equal an enum member name as produced by ToString, such as the
         ' name of BypassMetadataCheck_Enabled. Anything else gives the default.
         Select Case oSwitchSetting.ToString
            Case Albezo.Base.UIBase.CPMetadataCheck.BypassMetadataCheck_Disabled.ToString
               Return Albezo.Base.UIBase.CPMetadataCheck.BypassMetadataCheck_Disabled
            Case Albezo.Base.UIBase.CPMetadataCheck.BypassMetadataCheck_Enabled.ToString
               Return Albezo.Base.UIBase.CPMetadataCheck.BypassMetadataCheck_Enabled
            Case Else
               Return Albezo.Base.UIBase.CPMetadataCheck.DefaultBypassMetadataCheck
         End Select
      End If
   End Function

   ''' <summary>
   ''' Empty string is more useful than null references usually
   ''' </summary>
   <OnDeserialized()>
   Private Sub OnDeserialized(ByVal context As StreamingContext)
      ' Runs after deserialization because of the OnDeserialized attribute. Any of these string
      ' properties missing from the stream comes back as Nothing and is replaced here with an
      ' empty string, so later string operations do not meet a null.
      If AssistantName Is Nothing Then AssistantName = String.Empty
      If AssistantPhone Is Nothing Then AssistantPhone = String.Empty
      If BusinessAddress Is Nothing Then BusinessAddress = String.Empty
      If BusinessAddressLine2 Is Nothing Then BusinessAddressLine2 = String.Empty
      If BusinessAddressLine3 Is Nothing Then BusinessAddressLine3 = String.Empty
      If BusinessCity Is Nothing Then BusinessCity = String.Empty
      If BusinessFax Is Nothing Then BusinessFax = String.Empty
      If BusinessPhone Is Nothing Then BusinessPhone = String.Empty
      If BusinessPhone2 Is Nothing Then BusinessPhone2 = String.Empty
      If BusinessPostal Is Nothing Then BusinessPostal = String.Empty
      If CarPhone Is Nothing Then CarPhone = String.Empty
      ' ContactId is normalised too, so checks such as a length test work on a deserialized
      ' contact without an id.
      If ContactId Is Nothing Then ContactId = String.Empty
      If ContactText1 Is Nothing Then ContactText1 = String.Empty
      If ContactText2 Is Nothing Then ContactText2 = String.Empty
      If ContactText3 Is Nothing Then ContactText3 = String.Empty
      If Department Is Nothing Then Department = String.Empty
      If Description Is Nothing Then Description = String.Empty
      If Email1 Is Nothing Then Email1 = String.Empty
      If Email2 Is Nothing Then Email2 = String.Empty
      If Email3 Is Nothing Then Email3 = String.Empty
      If FirstName Is Nothing Then FirstName = String.Empty
      If History Is Nothing Then History = String.Empty
      If HistoryUpdates Is Nothing Then HistoryUpdates = String.Empty
      If HomeAddress Is Nothing Then HomeAddress = String.Empty
      If HomeAddressLine2 Is Nothing Then HomeAddressLine2 = String.Empty
      If HomeAddressLine3 Is Nothing Then HomeAddressLine3 = String.Empty
      If HomeCity Is Nothing Then HomeCity = String.Empty
      If HomeFax Is Nothing Then HomeFax = String.Empty
      If HomePhone Is Nothing Then HomePhone = String.Empty
      If HomePhone2 Is Nothing Then HomePhone2 = String.Empty
      If HomePostal Is Nothing Then HomePostal = String.Empty
      If LastName Is Nothing Then LastName = String.Empty
      If ManagerName Is Nothing Then ManagerName = String.Empty
      If ManagerPhone Is Nothing Then ManagerPhone = String.Empty
      If MiddleName Is Nothing Then MiddleName = String.Empty
      If MobilePhone Is Nothing Then MobilePhone = String.Empty
      If Name Is Nothing Then Name = String.Empty
      If NickName Is Nothing Then NickName = String.Empty
      If Office Is Nothing Then Office = String.Empty
      If OtherAddress Is Nothing Then OtherAddress = String.Empty
      If OtherAddressLine2 Is Nothing Then OtherAddressLine2 = String.Empty
      If OtherAddressLine3 Is Nothing Then OtherAddressLine3 = String.Empty
      If OtherCity Is Nothing Then OtherCity = String.Empty
      If OtherFax Is Nothing Then OtherFax = String.Empty
      If OtherPhone Is Nothing Then OtherPhone = String.Empty
      If OtherPostal Is Nothing Then OtherPostal = String.Empty
      If Pager Is Nothing Then Pager = String.Empty
      If Prefix Is Nothing Then Prefix = String.Empty
      If PrimaryPhone Is Nothing Then PrimaryPhone = String.Empty
      If Profession Is Nothing Then Profession = String.Empty
      If SpouseName Is Nothing Then SpouseName = String.Empty
      If Suffix Is Nothing Then Suffix = String.Empty
      If Title Is Nothing Then Title = String.Empty
      ' Only the string properties listed here are normalised. Reference properties such as
      ' Customer are left as deserialized, so any new string property needs its own line to get
      ' the same empty default.
      If WebAddress Is Nothing Then WebAddress = String.Empty
   End Sub

End Class
