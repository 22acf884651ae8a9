' Fills a contact template Xml with one stored contact's values and returns it as a string.
' GetByXML takes the template from sXML, or from GetXMLStructure when sXML is empty. It takes the
' contact Id from sContactId, then from the template's contactid element, then from this
' instance's ContactId, in that order. It loads a separate ApiContact with GetContact, then walks
' the children of the contact element and writes each recognised member into its node. Errors are
' gathered in a clone of mCPEx and copied back into mCPEx in the Finally block, which also writes
' the logs. On failure the caller finds the error there, and the returned string is the sXML it
' passed in.
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.Reflection.Emit
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.BusinessServices
Imports Albezo.CommonServices
Imports Albezo.CommonServices.Encryption
Imports Albezo.UIBase

Partial Public Class ApiContact
    Inherits APIBase
    Implements Albezo.Base.BusinessBase.IContactBase

    ''' -----------------------------------------------------------------------------
    ''' 
    ''' <summary>
    '''     Obtains complete information for a Contact in an Xml string.
    ''' </summary>
    ''' <param name="sXML">
    '''     Xml string with parameters that describe the
    '''     Contact to be retrieved. The structure of the Xml is as follows:
    '''     <ContactInfo><ContactId></ContactId></ContactInfo>
    ''' <para>
    '''     Leave sXML as an empty string ("") to get the address of this
    '''     method's XMLstructure template (a.k.a. arguments Xml template). To get the
    '''     structure of the return Xml template, pass the XMLstructure of this argument
    '''     and the ContactId.
    ''' </para>
    ''' </param>
    ''' <param name="sContactId">
    '''     Parameter that allows you to specify the contact
    '''     Id without passing in the entire XML string. Hence, you can either pass
    '''     the contact Id in this parameter or in the Xml string. Pass an empty string
    '''     ("") in if you choose to pass in the XML string instead.
    ''' </param>
    ''' <remarks>
    '''     Information is organized in a specific structure for
    '''     returning Contact information. The structure is described by the XML returned
    '''     by passing in an empty string ("") for sXML to
    '''     <see cref="ApiContact.GetByXML">GetByXML</see>.
    '''     For further information on this subject, refer to the
    '''     <a href="htmlhelp://context.chm::/home-AlbezoAPI.htm">APIWizard
    '''         Help</a>
    ''' </remarks>
    ''' <example>
    '''     Below is an example of how to call this method in VB. The following two lines
    '''     are placed inside a button's OnClick subroutine. When the button is clicked, <c>
    '''     Contact</c> is the name of the Contact instance and <c>
    '''     ContactId</c> is the name of the Contact textbox.
    '''     <code>
    '''              Dim Contact as New Contact (sessionObject)
    '''              ContactInfo.Text = Contact.GetByXML("", ContactId.Text)
    '''         </code>
    '''     The second line calls the <c>GetByXML</c> method and passes in two parameters:
    '''     the <paramref name="sXML" /> parameter as an empty string ("") and the
    '''     <paramref name="sContactId" /> parameter, which is initially <c>xxx</c>. A return
    '''     string, either an XML instance with the Contact information or an error
    '''     description is then populated to the <c>
    '''         ContactInfo</c> textbox that has its Text property set to True.
    ''' </example>
    ''' -----------------------------------------------------------------------------
    Public Overloads Function GetByXML(Optional ByVal sXML As String = "", Optional ByVal sContactId As String = "") As String

        ' Captures the current method's frame. Inside the Try it is handed to ceErr.SetSource so
        ' the error record is tagged with it, and then it is released.
        Dim newstack As New StackFrame
        Dim oXDoc As New Xml.XmlDocument()
        Dim oNodes As Xml.XmlNodeList = Nothing
        Dim oNode As Xml.XmlNode
        ' ceErr starts as a clone of the instance's mCPEx so this call builds its own error state.
        ' The Finally block copies it back into mCPEx, which is where the outcome of the call ends
        ' up.
        Dim ceErr As ApiException = mCPEx.Clone
        '...INITIALIZE A CONTACT OBJECT...
        Dim oContact As New ApiContact()
        ' Holds the error number that picks the branch taken: -7 for a missing Id, otherwise the
        ' number reported by the loaded contact's CPException, where 0 lets the template be
        ' filled.
        Dim iResult As Integer
        ' sTmp is the value returned at the end; sId is the contact Id resolved from the
        ' arguments, the template or the instance.
        Dim sTmp, sId As String

        sId = String.Empty
        ' New Integer yields 0, so iResult starts at the same value the code treats as success.
        iResult = New Integer

        ' sTmp is captured before sXML can be replaced by the template. Every exit that does not
        ' reach the serialisation below therefore returns the caller's own sXML, which is an empty
        ' string when the caller passed one.
        sTmp = sXML
        Dim oNewContact As New ApiContact()

        Try

            ' Tags ceErr with the captured frame before any error can be set on it. The frame is
            ' not needed afterwards, so the local reference is dropped at once.
            ceErr.SetSource(newstack)
            newstack = Nothing

            '...IF GETREQUESTXML, GET THE XMLSTRUCTURE OF THE CLASSNAME CONTACT
            If sXML = String.Empty Then
                ' With no template supplied, the structure from GetXMLStructure is parsed and
                ' filled like a caller's template. The return value still differs: sTmp holds the
                ' empty input and only changes if the fill reaches the serialisation step.
                sXML = GetXMLStructure()
            End If

            ' CleanXMLString runs on the text before parsing. Input that still is not well-formed
            ' Xml makes LoadXml throw, the Catch records it, and the caller gets its original
            ' argument back.
            oXDoc.LoadXml(COMUtility.CleanXMLString(sXML))

            '...GET THE Id OF THE CONTACT...IF PASSED IN...GET IT FROM THE XMLSTRING (IF ANY)
            If sContactId = String.Empty Then
                ' The XPath is case-sensitive, so only a lowercase contactid element matches, and
                ' the first one in document order wins. If there is none, the Nothing result
                ' throws on InnerXml and the Catch records it. InnerXml is not trimmed, so content
                ' such as a single space counts as an Id and skips the fallback below.
                sId = oXDoc.SelectSingleNode("//contactid").InnerXml
            Else
                ' An explicit sContactId takes precedence, and in this branch the template's
                ' contactid element is not read at all.
                sId = sContactId
                COMUtility.IsValidId(sId, False)
            End If

            '...IF Id WASN'T SPECIFIED, USE THE CONTACT OBJECT'S ASSIGNED CONTACTID
            If sId.Length = 0 Then
                ' Falls back to the Id this instance already carries. A caller whose instance has
                ' a ContactId set can therefore pass a template with an empty contactid element
                ' and no sContactId.
                sId = ContactId
            End If
            '...IF Id REMAINS EMPTY THEN SET THE APPROPRIATE ERROR AND EXIT
            If sId Is Nothing OrElse sId.Length = 0 Then
                ' -7 marks a missing Id. Exit Try jumps straight to the Finally block, so the
                ' caller gets its original sXML back and finds the error in mCPEx.
                iResult = -7
                ceErr.SetError(iResult, "Invalid or missing parameter: sContactId", False, "")
                Exit Try
            End If

            '...POPULATE THE CONTACT OBJECT...DIRECTLY WITHOUT PASSING BACK A RETURN STRING
            oContact.CPConnection = mCPCon
            ' Values are read from the separate oContact object, so this instance's own properties
            ' are not changed by the fill. The connection is given to oContact before the load and
            ' also to the object GetContact returns.
            oContact.GetContact(sId).CPConnection = mCPCon
            ' The loaded object's exception number decides what follows: 0 fills the template, and
            ' any other value is reported through ceErr with that same number.
            iResult = oContact.CPException.Number

            '...IF THERE'S NO ERROR POPULATING THE CONTACT OBJECT...
            'NOT DOING IT THIS WAY MIGHT CAUSE AN INFINITE LOOP DUE TO THE NUMBER OF
            'OCCURENCES OF THIS METHOD (GETBYXML) THAT ARE INVOKED DURING RETRIEVAL OF
            'REFERENCE MEMBERS AND PROPERTIES ESPECIALLY IF THERE'S AN ERROR GETTING ONE
            'OF THEM.
            If iResult = 0 Then
                Dim xNode As Xml.XmlNode = oXDoc.DocumentElement

                'IF THERE ARE CHILD ELEMENTS...GO NODE BY NODE...AND RETRIEVE VALUES
                If oXDoc.SelectSingleNode("//contact").HasChildNodes Then
                    ' Only the direct children of the contact element are examined. Elements whose
                    ' names match no Case below are left exactly as the template had them.
                    For Each oNode In oXDoc.SelectSingleNode("//contact").ChildNodes

                        ' oNodes is set again for every element, so a grouped case never reads
                        ' grandchildren left over from the previous element. It is Nothing for
                        ' leaf elements.
                        If oNode.HasChildNodes Then
                            oNodes = oNode.ChildNodes
                        Else
                            oNodes = Nothing
                        End If
                        ' Matching on the element name here is exact and case-sensitive: an
                        ' element named ContactId would fall through unchanged. The grandchildren
                        ' inside grouped members are matched after ToLower instead, so their case
                        ' does not matter.
                        Select Case oNode.Name
                            '...USE oContact AND IT'S PROPERTIES TO CALL THE RESPECTIVE METHODS AND/OR PROPERTIES

                            '-- CONTACT IDENTIFICATION MEMBERS --

                            Case "createdbyid"
                                ' Written unconditionally, unlike most members below. The
                                ' creator's Id replaces the template text even when it is empty.
                                oNode.InnerText = oContact.CreatedBy.ActionPerson.Id

                            Case "createdon"
                                ' Option Strict Off lets the Date be assigned to the String
                                ' InnerText through an implicit conversion. Unlike updatedon,
                                ' there is no MinValue guard, so an unset creation date is still
                                ' written.
                                oNode.InnerText = oContact.CreatedBy.ActionDate

                            Case "deleted"
                                ' The Boolean is rendered with ToString, giving True or False, and
                                ' is always written.
                                oNode.InnerText = oContact.Deleted.ToString()
                            Case "updatedbyid"
                                ' The updater Id is written only when IsValidId returns True for
                                ' it. Any other Id leaves the template text in place.
                                If COMUtility.IsValidId(oContact.UpdatedBy.ActionPerson.Id, False) Then
                                    oNode.InnerText = oContact.UpdatedBy.ActionPerson.Id
                                End If

                            Case "updatedon"
                                ' Both tests must pass before writing. A value equal to
                                ' Date.MinValue, the default of an unset Date, leaves the template
                                ' text as it was rather than writing the minimum date.
                                If IsDate(oContact.UpdatedBy.ActionDate) AndAlso oContact.UpdatedBy.ActionDate > Date.MinValue Then
                                    oNode.InnerText = oContact.UpdatedBy.ActionDate
                                End If

                            Case "contactid"
                                ' Writes back the loaded contact's own Id, so the returned
                                ' document carries the Id that was actually retrieved, whichever
                                ' source sId came from.
                                If oContact.ContactId <> String.Empty Then
                                    oNode.InnerText = oContact.ContactId
                                End If

                            ' Plain string members all follow this pattern: they are written only
                            ' when non-empty. An empty value keeps whatever default text the
                            ' template had rather than clearing it; for example, a template name
                            ' of x with an empty Name returns x.
                            Case "name"
                                If oContact.Name <> String.Empty Then
                                    oNode.InnerText = oContact.Name
                                End If
                            Case "firstname"
                                If oContact.FirstName <> String.Empty Then
                                    oNode.InnerText = oContact.FirstName
                                End If
                            Case "lastname"
                                If oContact.LastName <> String.Empty Then
                                    oNode.InnerText = oContact.LastName
                                End If
                            Case "middlename"
                                If oContact.MiddleName <> String.Empty Then
                                    oNode.InnerText = oContact.MiddleName
                                End If
                            Case "nickname"
                                If oContact.NickName <> String.Empty Then
                                    oNode.InnerText = oContact.NickName
                                End If

                                '-- CATEGORIZATION MEMBERS --
                            Case "customer"
                                ' A grouped member is filled only through its id, name or
                                ' alternatename children; other children are ignored. The
                                ' block is skipped while oNodes is Nothing or empty, which is
                                ' the case when the current element has no children.
                                If Not (oNodes Is Nothing) AndAlso oNodes.Count > 0 Then
                                    For Each oTmpNode As Xml.XmlNode In oNodes
                                        Select Case oTmpNode.Name.ToLower
                                            Case "id"
                                                ' Grouped Ids are validated with IsValidId and a
                                                ' second argument of True. The id child is written
                                                ' only when the call returns True.
                                                If COMUtility.IsValidId(oContact.Customer.Id, True) Then
                                                    oTmpNode.InnerText = oContact.Customer.Id
                                                End If

                                            Case "name"
                                                ' The name and alternatename children use the plain
                                                ' non-empty rule, so an empty customer name leaves
                                                ' the template text in place.
                                                If oContact.Customer.Name <> String.Empty Then
                                                    oTmpNode.InnerText = oContact.Customer.Name
                                                End If

                                            Case "alternatename"
                                                If oContact.Customer.AlternateName <> String.Empty Then
                                                    oTmpNode.InnerText = oContact.Customer.AlternateName
                                                End If
                                        End Select
                                    Next
                                End If

                                '-- GENERAL INFORMATION MEMBERS --
                            Case "assistantname"
                                ' Assistant name and phone are independent plain strings; either
                                ' can be written while the other keeps its template text.
                                If oContact.AssistantName <> String.Empty Then
                                    oNode.InnerText = oContact.AssistantName
                                End If
                            Case "assistantphone"
                                If oContact.AssistantPhone <> String.Empty Then
                                    oNode.InnerText = oContact.AssistantPhone
                                End If
                            Case "availabletoall"
                                ' Written unconditionally, and the property value goes through the
                                ' implicit conversion that Option Strict Off allows. The template
                                ' text is therefore always replaced.
                                oNode.InnerText = oContact.AvailableToAll
                            Case "anniversary"
                                ' Uses the same MinValue guard as updatedon: an unset anniversary
                                ' is left out rather than written as the minimum date.
                                If IsDate(oContact.Anniversary) AndAlso oContact.Anniversary > Date.MinValue Then
                                    oNode.InnerText = oContact.Anniversary
                                End If
                            Case "birthday"
                                ' The birthday uses the same two-part guard; IsDate must accept
                                ' the value before the comparison with Date.MinValue can let it
                                ' through.
                                If IsDate(oContact.Birthday) AndAlso oContact.Birthday > Date.MinValue Then
                                    oNode.InnerText = oContact.Birthday
                                End If
                            Case "businessaddress"
                                ' Each of the three business address lines is a separate member,
                                ' filled only when that line itself is non-empty.
                                If oContact.BusinessAddress <> String.Empty Then
                                    oNode.InnerText = oContact.BusinessAddress
                                End If

                            Case "businessaddressline2"
                                If oContact.BusinessAddressLine2 <> String.Empty Then
                                    oNode.InnerText = oContact.BusinessAddressLine2
                                End If

                            Case "businessaddressline3"
                                If oContact.BusinessAddressLine3 <> String.Empty Then
                                    oNode.InnerText = oContact.BusinessAddressLine3
                                End If
                            Case "businesscity"
                                If oContact.BusinessCity <> String.Empty Then
                                    oNode.InnerText = oContact.BusinessCity
                                End If
                            Case "businesscountry"
                                ' Country children follow the grouped pattern, but the country Id
                                ' is only tested for being non-empty, not with IsValidId as
                                ' province and work-location Ids are. An alternatename child is
                                ' not handled here.
                                If Not (oNodes Is Nothing) AndAlso oNodes.Count > 0 Then
                                    For Each oTmpNode As Xml.XmlNode In oNodes
                                        Select Case oTmpNode.Name.ToLower
                                            Case "id"
                                                If oContact.BusinessCountry.Id <> String.Empty Then
                                                    oTmpNode.InnerText = oContact.BusinessCountry.Id
                                                End If

                                            Case "name"
                                                If oContact.BusinessCountry.Name <> String.Empty Then
                                                    oTmpNode.InnerText = oContact.BusinessCountry.Name
                                                End If
                                        End Select
                                    Next
                                End If
                            Case "businessfax"
                                If oContact.BusinessFax <> String.Empty Then
                                    oNode.InnerText = oContact.BusinessFax
                                End If

                            Case "businessphone"
                                If oContact.BusinessPhone <> String.Empty Then
                                    oNode.InnerText = oContact.BusinessPhone
                                End If

                            Case "businessphone2"
                                If oContact.BusinessPhone2 <> String.Empty Then
                                    oNode.InnerText = oContact.BusinessPhone2
                                End If
                            Case "businesspostal"
                                If oContact.BusinessPostal <> String.Empty Then
                                    oNode.InnerText = oContact.BusinessPostal
                                End If

                            Case "businessprovince"
                                ' Province children are matched on id and name only; the Id goes
                                ' through IsValidId with True before it is written.
                                If Not (oNodes Is Nothing) AndAlso oNodes.Count > 0 Then
                                    For Each oTmpNode As Xml.XmlNode In oNodes
                                        Select Case oTmpNode.Name.ToLower
                                            Case "id"
                                                If COMUtility.IsValidId(oContact.BusinessProvince.Id, True) Then
                                                    oTmpNode.InnerText = oContact.BusinessProvince.Id
                                                End If

                                            Case "name"
                                                If oContact.BusinessProvince.Name <> String.Empty Then
                                                    oTmpNode.InnerText = oContact.BusinessProvince.Name
                                                End If
                                        End Select
                                    Next
                                End If
                            Case "businessworklocationgroup"
                                ' A work-location group and a work location are separate grouped
                                ' members. Each is filled from its own property, with the same id
                                ' and name handling as provinces.
                                If Not (oNodes Is Nothing) AndAlso oNodes.Count > 0 Then
                                    For Each oTmpNode As Xml.XmlNode In oNodes
                                        Select Case oTmpNode.Name.ToLower
                                            Case "id"
                                                If COMUtility.IsValidId(oContact.BusinessWorkLocationGroup.Id, True) Then
                                                    oTmpNode.InnerText = oContact.BusinessWorkLocationGroup.Id
                                                End If

                                            Case "name"
                                                If oContact.BusinessWorkLocationGroup.Name <> String.Empty Then
                                                    oTmpNode.InnerText = oContact.BusinessWorkLocationGroup.Name
                                                End If
                                        End Select
                                    Next
                                End If
                            Case "businessworklocation"
                                If Not (oNodes Is Nothing) AndAlso oNodes.Count > 0 Then
                                    For Each oTmpNode As Xml.XmlNode In oNodes
                                        Select Case oTmpNode.Name.ToLower
                                            Case "id"
                                                If COMUtility.IsValidId(oContact.BusinessWorkLocation.Id, True) Then
                                                    oTmpNode.InnerText = oContact.BusinessWorkLocation.Id
                                                End If

                                            Case "name"
                                                If oContact.BusinessWorkLocation.Name <> String.Empty Then
                                                    oTmpNode.InnerText = oContact.BusinessWorkLocation.Name
                                                End If
                                        End Select
                                    Next
                                End If
                            Case "carphone"
                                If oContact.CarPhone <> String.Empty Then
                                    oNode.InnerText = oContact.CarPhone
                                End If
                            Case "contactcode1"
                                ' The three code members accept only id and name children. An
                                ' alternatename child, which customer does fill, is left untouched
                                ' in these groups.
                                If Not (oNodes Is Nothing) AndAlso oNodes.Count > 0 Then
                                    For Each oTmpNode As Xml.XmlNode In oNodes
                                        Select Case oTmpNode.Name.ToLower
                                            Case "id"
                                                If COMUtility.IsValidId(oContact.ContactCode1.Id, True) Then
                                                    oTmpNode.InnerText = oContact.ContactCode1.Id
                                                End If

                                            Case "name"
                                                If oContact.ContactCode1.Name <> String.Empty Then
                                                    oTmpNode.InnerText = oContact.ContactCode1.Name
                                                End If
                                        End Select
                                    Next
                                End If

                            Case "contactcode2"
                                If Not (oNodes Is Nothing) AndAlso oNodes.Count > 0 Then
                                    For Each oTmpNode As Xml.XmlNode In oNodes
                                        Select Case oTmpNode.Name.ToLower
                                            Case "id"
                                                If COMUtility.IsValidId(oContact.ContactCode2.Id, True) Then
                                                    oTmpNode.InnerText = oContact.ContactCode2.Id
                                                End If

                                            Case "name"
                                                If oContact.ContactCode2.Name <> String.Empty Then
                                                    oTmpNode.InnerText = oContact.ContactCode2.Name
                                                End If
                                        End Select
                                    Next
                                End If

                            Case "contactcode3"
                                If Not (oNodes Is Nothing) AndAlso oNodes.Count > 0 Then
                                    For Each oTmpNode As Xml.XmlNode In oNodes
                                        Select Case oTmpNode.Name.ToLower
                                            Case "id"
                                                If COMUtility.IsValidId(oContact.ContactCode3.Id, True) Then
                                                    oTmpNode.InnerText = oContact.ContactCode3.Id
                                                End If

                                            Case "name"
                                                If oContact.ContactCode3.Name <> String.Empty Then
                                                    oTmpNode.InnerText = oContact.ContactCode3.Name
                                                End If
                                        End Select
                                    Next
                                End If
                            ' The three free-text members are plain strings under the non-empty
                            ' rule, unlike the grouped code members above them.
                            Case "contacttext1"
                                If oContact.ContactText1 <> String.Empty Then
                                    oNode.InnerText = oContact.ContactText1
                                End If

                            Case "contacttext2"
                                If oContact.ContactText2 <> String.Empty Then
                                    oNode.InnerText = oContact.ContactText2
                                End If

                            Case "contacttext3"
                                If oContact.ContactText3 <> String.Empty Then
                                    oNode.InnerText = oContact.ContactText3
                                End If
                            Case "contacttype"
                                ' The contact type is grouped like the code members, so its Id is
                                ' written only when IsValidId with True returns True.
                                If Not (oNodes Is Nothing) AndAlso oNodes.Count > 0 Then
                                    For Each oTmpNode As Xml.XmlNode In oNodes
                                        Select Case oTmpNode.Name.ToLower
                                            Case "id"
                                                If COMUtility.IsValidId(oContact.ContactType.Id, True) Then
                                                    oTmpNode.InnerText = oContact.ContactType.Id
                                                End If

                                            Case "name"
                                                If oContact.ContactType.Name <> String.Empty Then
                                                    oTmpNode.InnerText = oContact.ContactType.Name
                                                End If
                                        End Select
                                    Next
                                End If
                            Case "department"
                                If oContact.Department <> String.Empty Then
                                    oNode.InnerText = oContact.Department
                                End If
                            Case "description"
                                If oContact.Description <> String.Empty Then
                                    oNode.InnerText = oContact.Description
                                End If
                            ' The three e-mail addresses are independent members; an empty Email2
                            ' keeps its template text even when Email1 and Email3 are written.
                            Case "email1"
                                If oContact.Email1 <> String.Empty Then
                                    oNode.InnerText = oContact.Email1
                                End If
                            Case "email2"
                                If oContact.Email2 <> String.Empty Then
                                    oNode.InnerText = oContact.Email2
                                End If

                            Case "email3"
                                If oContact.Email3 <> String.Empty Then
                                    oNode.InnerText = oContact.Email3
                                End If
                            ' History is written as InnerText, so any markup-like characters in
                            ' the stored value are escaped rather than parsed into child nodes.
                            Case "history"
                                If oContact.History <> String.Empty Then
                                    oNode.InnerText = oContact.History
                                End If
                            Case "homeaddress"
                                If oContact.HomeAddress <> String.Empty Then
                                    oNode.InnerText = oContact.HomeAddress
                                End If

                            Case "homeaddressline2"
                                If oContact.HomeAddressLine2 <> String.Empty Then
                                    oNode.InnerText = oContact.HomeAddressLine2
                                End If

                            Case "homeaddressline3"
                                If oContact.HomeAddressLine3 <> String.Empty Then
                                    oNode.InnerText = oContact.HomeAddressLine3
                                End If
                            Case "homecity"
                                If oContact.HomeCity <> String.Empty Then
                                    oNode.InnerText = oContact.HomeCity
                                End If
                            Case "homecountry"
                                ' The home country uses the same non-empty Id test as
                                ' businesscountry, not IsValidId.
                                If Not (oNodes Is Nothing) AndAlso oNodes.Count > 0 Then
                                    For Each oTmpNode As Xml.XmlNode In oNodes
                                        Select Case oTmpNode.Name.ToLower
                                            Case "id"
                                                If oContact.HomeCountry.Id <> String.Empty Then
                                                    oTmpNode.InnerText = oContact.HomeCountry.Id
                                                End If

                                            Case "name"
                                                If oContact.HomeCountry.Name <> String.Empty Then
                                                    oTmpNode.InnerText = oContact.HomeCountry.Name
                                                End If
                                        End Select
                                    Next
                                End If
                            Case "homefax"
                                If oContact.HomeFax <> String.Empty Then
                                    oNode.InnerText = oContact.HomeFax
                                End If

                            Case "homephone"
                                If oContact.HomePhone <> String.Empty Then
                                    oNode.InnerText = oContact.HomePhone
                                End If

                            Case "homephone2"
                                If oContact.HomePhone2 <> String.Empty Then
                                    oNode.InnerText = oContact.HomePhone2
                                End If
                            Case "homepostal"
                                If oContact.HomePostal <> String.Empty Then
                                    oNode.InnerText = oContact.HomePostal
                                End If

                            Case "homeprovince"
                                ' The home province, work-location group and work location mirror
                                ' their business counterparts, each filled from its own home
                                ' property.
                                If Not (oNodes Is Nothing) AndAlso oNodes.Count > 0 Then
                                    For Each oTmpNode As Xml.XmlNode In oNodes
                                        Select Case oTmpNode.Name.ToLower
                                            Case "id"
                                                If COMUtility.IsValidId(oContact.HomeProvince.Id, True) Then
                                                    oTmpNode.InnerText = oContact.HomeProvince.Id
                                                End If

                                            Case "name"
                                                If oContact.HomeProvince.Name <> String.Empty Then
                                                    oTmpNode.InnerText = oContact.HomeProvince.Name
                                                End If
                                        End Select
                                    Next
                                End If
                            Case "homeworklocationgroup"
                                If Not (oNodes Is Nothing) AndAlso oNodes.Count > 0 Then
                                    For Each oTmpNode As Xml.XmlNode In oNodes
                                        Select Case oTmpNode.Name.ToLower
                                            Case "id"
                                                If COMUtility.IsValidId(oContact.HomeWorkLocationGroup.Id, True) Then
                                                    oTmpNode.InnerText = oContact.HomeWorkLocationGroup.Id
                                                End If

                                            Case "name"
                                                If oContact.HomeWorkLocationGroup.Name <> String.Empty Then
                                                    oTmpNode.InnerText = oContact.HomeWorkLocationGroup.Name
                                                End If
                                        End Select
                                    Next
                                End If
                            Case "homeworklocation"
                                If Not (oNodes Is Nothing) AndAlso oNodes.Count > 0 Then
                                    For Each oTmpNode As Xml.XmlNode In oNodes
                                        Select Case oTmpNode.Name.ToLower
                                            Case "id"
                                                If COMUtility.IsValidId(oContact.HomeWorkLocation.Id, True) Then
                                                    oTmpNode.InnerText = oContact.HomeWorkLocation.Id
                                                End If

                                            Case "name"
                                                If oContact.HomeWorkLocation.Name <> String.Empty Then
                                                    oTmpNode.InnerText = oContact.HomeWorkLocation.Name
                                                End If
                                        End Select
                                    Next
                                End If
                            ' Manager name and phone follow the plain non-empty rule and are
                            ' written independently of each other.
                            Case "managername"
                                If oContact.ManagerName <> String.Empty Then
                                    oNode.InnerText = oContact.ManagerName
                                End If

                            Case "managerphone"
                                If oContact.ManagerPhone <> String.Empty Then
                                    oNode.InnerText = oContact.ManagerPhone
                                End If

                            Case "mobilephone"
                                If oContact.MobilePhone <> String.Empty Then
                                    oNode.InnerText = oContact.MobilePhone
                                End If
                            Case "office"
                                If oContact.Office <> String.Empty Then
                                    oNode.InnerText = oContact.Office
                                End If
                            Case "otheraddress"
                                If oContact.OtherAddress <> String.Empty Then
                                    oNode.InnerText = oContact.OtherAddress
                                End If

                            Case "otheraddressline2"
                                If oContact.OtherAddressLine2 <> String.Empty Then
                                    oNode.InnerText = oContact.OtherAddressLine2
                                End If

                            Case "otheraddressline3"
                                If oContact.OtherAddressLine3 <> String.Empty Then
                                    oNode.InnerText = oContact.OtherAddressLine3
                                End If
                            Case "othercity"
                                If oContact.OtherCity <> String.Empty Then
                                    oNode.InnerText = oContact.OtherCity
                                End If
                            Case "othercountry"
                                ' The other country uses the same non-empty Id test as the
                                ' business and home countries.
                                If Not (oNodes Is Nothing) AndAlso oNodes.Count > 0 Then
                                    For Each oTmpNode As Xml.XmlNode In oNodes
                                        Select Case oTmpNode.Name.ToLower
                                            Case "id"
                                                If oContact.OtherCountry.Id <> String.Empty Then
                                                    oTmpNode.InnerText = oContact.OtherCountry.Id
                                                End If

                                            Case "name"
                                                If oContact.OtherCountry.Name <> String.Empty Then
                                                    oTmpNode.InnerText = oContact.OtherCountry.Name
                                                End If
                                        End Select
                                    Next
                                End If
                            Case "otherfax"
                                If oContact.OtherFax <> String.Empty Then
                                    oNode.InnerText = oContact.OtherFax
                                End If

                            Case "otherphone"
                                If oContact.OtherPhone <> String.Empty Then
                                    oNode.InnerText = oContact.OtherPhone
                                End If

                            Case "otherpostal"
                                If oContact.OtherPostal <> String.Empty Then
                                    oNode.InnerText = oContact.OtherPostal
                                End If
                            Case "otherprovince"
                                ' The other province and other work locations repeat the grouped
                                ' handling of the business and home sets, each filled from its own
                                ' property.
                                If Not (oNodes Is Nothing) AndAlso oNodes.Count > 0 Then
                                    For Each oTmpNode As Xml.XmlNode In oNodes
                                        Select Case oTmpNode.Name.ToLower
                                            Case "id"
                                                If COMUtility.IsValidId(oContact.OtherProvince.Id, True) Then
                                                    oTmpNode.InnerText = oContact.OtherProvince.Id
                                                End If

                                            Case "name"
                                                If oContact.OtherProvince.Name <> String.Empty Then
                                                    oTmpNode.InnerText = oContact.OtherProvince.Name
                                                End If
                                        End Select
                                    Next
                                End If
                            Case "otherworklocationgroup"
                                If Not (oNodes Is Nothing) AndAlso oNodes.Count > 0 Then
                                    For Each oTmpNode As Xml.XmlNode In oNodes
                                        Select Case oTmpNode.Name.ToLower
                                            Case "id"
                                                If COMUtility.IsValidId(oContact.OtherWorkLocationGroup.Id, True) Then
                                                    oTmpNode.InnerText = oContact.OtherWorkLocationGroup.Id
                                                End If

                                            Case "name"
                                                If oContact.OtherWorkLocationGroup.Name <> String.Empty Then
                                                    oTmpNode.InnerText = oContact.OtherWorkLocationGroup.Name
                                                End If
                                        End Select
                                    Next
                                End If
                            Case "otherworklocation"
                                If Not (oNodes Is Nothing) AndAlso oNodes.Count > 0 Then
                                    For Each oTmpNode As Xml.XmlNode In oNodes
                                        Select Case oTmpNode.Name.ToLower
                                            Case "id"
                                                If COMUtility.IsValidId(oContact.OtherWorkLocation.Id, True) Then
                                                    oTmpNode.InnerText = oContact.OtherWorkLocation.Id
                                                End If

                                            Case "name"
                                                If oContact.OtherWorkLocation.Name <> String.Empty Then
                                                    oTmpNode.InnerText = oContact.OtherWorkLocation.Name
                                                End If
                                        End Select
                                    Next
                                End If
                            Case "pager"
                                If oContact.Pager <> String.Empty Then
                                    oNode.InnerText = oContact.Pager
                                End If

                            Case "prefix"
                                If oContact.Prefix <> String.Empty Then
                                    oNode.InnerText = oContact.Prefix
                                End If

                            Case "primaryphone"
                                If oContact.PrimaryPhone <> String.Empty Then
                                    oNode.InnerText = oContact.PrimaryPhone
                                End If
                            Case "profession"
                                If oContact.Profession <> String.Empty Then
                                    oNode.InnerText = oContact.Profession
                                End If
                            Case "reference"
                                ' Unlike the neighbouring string members, Reference is written
                                ' even when empty, so an empty value clears the template text
                                ' instead of preserving it.
                                oNode.InnerText = oContact.Reference
                            Case "spousename"
                                If oContact.SpouseName <> String.Empty Then
                                    oNode.InnerText = oContact.SpouseName
                                End If
                            Case "suffix"
                                If oContact.Suffix <> String.Empty Then
                                    oNode.InnerText = oContact.Suffix
                                End If
                            Case "title"
                                If oContact.Title <> String.Empty Then
                                    oNode.InnerText = oContact.Title
                                End If
                            Case "webaddress"
                                If oContact.WebAddress <> String.Empty Then
                                    oNode.InnerText = oContact.WebAddress
                                End If

                        End Select
                    Next

                    ' Serialises the whole document, including any wrapper elements around
                    ' contact, so the caller gets the full template back with values filled in.
                    ' This is the only assignment that changes sTmp after it is initialised.
                    sTmp = oXDoc.InnerXml
                End If

            Else
                ' Passes the non-zero number from the loaded contact through unchanged, so mCPEx
                ' ends up with the underlying error code. sTmp still holds the original sXML.
                ceErr.SetError(iResult, "GetByXML: Error retrieving contact data.", True, "")
            End If

        Catch ex As Exception
            ' Any exception is recorded in ceErr instead of propagating, including an Xml parse
            ' error or a missing contact or contactid element. The function still returns
            ' normally, with the original sXML.
            ceErr.CopyError(ex, True)

        Finally
            ' Copying ceErr back is how this call's outcome reaches the instance. It runs on every
            ' path, including the early exit for a missing Id and the exception path.
            mCPEx.CopyError(ceErr, False)
            ' Logs are written after the copy, so they include whatever this call recorded.
            mCPEx.WriteLogs(False)
            ' ceErr is disposed only after its state has been copied into mCPEx. The references
            ' below are then released.
            ceErr.Dispose()
            oXDoc = Nothing
            oContact = Nothing

        End Try

        ' Returns the filled document when the contact loaded and its element had children. In
        ' every other case it returns the sXML originally passed in.
        Return sTmp

    End Function

End Class
