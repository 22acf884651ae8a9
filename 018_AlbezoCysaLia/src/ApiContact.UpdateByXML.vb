' Partial ApiContact members that update a contact from an XML document, test whether a contact id
' exists in the Contact table, return the contact XML template, and find a contact id by a
' user-defined field value. UpdateByXML resolves the target id, confirms it with Exists, loads the
' current record with GetContact, fills a second instance from the XML with SetPropertiesByXML,
' and saves through UpdateContact. UpdateByXML and GetIdByUDFText record errors and logs on a
' clone of mCPEx, copy it back into the instance in Finally, and then write the logs. Exists
' reports straight to mCPEx.
Option Strict Off
Option Explicit On
Imports Albezo.Base
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase
Imports Albezo.CommonServices
Imports Albezo.CommonServices.COMException
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices.Enumerations
Imports Albezo.CommonServices.SSO.SSOControl

Partial Public Class ApiContact : Inherits APIBase : Implements Albezo.Base.BusinessBase.IContactBase

    '**************************************************
    ' UpdateByXML()
    '
    ' Date: '7/8/2005
    ' Purpose: Updates a Contact using the XML string passed in
    '**************************************************
    Public Function UpdateByXML(ByVal sXML As String, Optional ByVal sContactId As String = "") As Integer

        Dim o As System.Diagnostics.StackFrame = New System.Diagnostics.StackFrame
        Dim xDOMDoc As System.Xml.XmlDocument = New System.Xml.XmlDocument
        Dim c_mCPEx As ApiException = Me.mCPEx.Clone
        Dim oContact As ApiContact = New ApiContact
        Dim oContactModified As ApiContact = New ApiContact
        Dim sId As String = String.Empty
        ' The status starts at -9, so -9 is returned if an exception is thrown before any status
        ' is assigned.
        Dim lErr As Integer = -9
        Dim sEmail1 As String = String.Empty
        Dim sFirstName As String = String.Empty
        Dim sLastName As String = String.Empty
        Dim sMiddleName As String = String.Empty
        Dim sFullName As String = String.Empty
        Dim oLookup As New ApiLookup
        Dim sMode As String = String.Empty
        Dim sModeValue As String = String.Empty

        Try
            c_mCPEx.SetSource(o)
            o = Nothing

            _Action = Base.BusinessBase.CPObjectAction.Edit

            c_mCPEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Info, "sXML")
            ' An empty argument is logged as "missing" rather than as a blank value.
            c_mCPEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Info, IIf(sContactId = "", "missing", sContactId), "sContactId: ")
            c_mCPEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Trace, "Begin ApiContact.UpdateByXML", "UpdateByXML")

            ' The input is cleaned before parsing. Malformed XML throws here, and the Catch then
            ' returns -9.
            xDOMDoc.LoadXml(COMUtility.CleanXMLString(sXML))

            ' The id is taken from the first of these that gives one: the argument, a contactid
            ' element anywhere in the document (its InnerXml), then the instance's ContactId
            ' property.
            If sContactId = String.Empty Then
                If Not xDOMDoc.SelectSingleNode("//contactid") Is Nothing Then
                    sId = xDOMDoc.SelectSingleNode("//contactid").InnerXml
                End If
            Else
                sId = sContactId
            End If

            'TFS-149281
            If sId.Length = 0 AndAlso (Not ContactId Is Nothing AndAlso ContactId.Length <> 0) Then
                sId = ContactId
            End If
            'END changes: TFS-149281

            If sId.Length > 0 Then
                ' An id that fails validation ends the call with eCPInvalidInput before any lookup
                ' is made.
                If Not (COMUtility.IsValidId(sId, True)) Then
                    lErr = CPErrors.eCPInvalidInput
                    c_mCPEx.SetError(lErr, "The contact id is missing or not correct")
                    Exit Try
                End If
            Else


                ' With no id known, the contact is found by its data instead. The pkfields entity
                ' names a key element: an entity of "Code " is trimmed and lowercased, and
                ' "//contactcode" is read for its value.
                If Not (xDOMDoc.SelectSingleNode("//additionalinfo/pkfields/entity") Is Nothing) Then
                    sMode = xDOMDoc.SelectSingleNode("//additionalinfo/pkfields/entity").InnerText
                End If
                If Len(sMode) > 0 Then
                    If Not xDOMDoc.SelectSingleNode("//contact" & Trim(sMode).ToLower) Is Nothing Then
                        sModeValue = xDOMDoc.SelectSingleNode("//contact" & Trim(sMode).ToLower).InnerText
                    End If
                End If

                If Not xDOMDoc.SelectSingleNode("//contact/email1") Is Nothing Then
                    sEmail1 = Trim(xDOMDoc.SelectSingleNode("//contact/email1").InnerText)
                End If

                If Not xDOMDoc.SelectSingleNode("//contact/firstname") Is Nothing Then
                    sFirstName = Trim(xDOMDoc.SelectSingleNode("//contact/firstname").InnerText)
                End If


                If Not xDOMDoc.SelectSingleNode("//contact/middlename") Is Nothing Then
                    sMiddleName = Trim(xDOMDoc.SelectSingleNode("//contact/middlename").InnerText)
                End If


                If Not xDOMDoc.SelectSingleNode("//contact/lastname") Is Nothing Then
                    sLastName = Trim(xDOMDoc.SelectSingleNode("//contact/lastname").InnerText)
                End If

                ' Trimmed first, middle and last names are combined into a full name by the
                ' lookup, over this instance's connection.
                oLookup.CPConnection = mCPCon
                sFullName = oLookup.GetFullName(sFirstName, sMiddleName, sLastName)

                ' Failure is read from the instance's mCPEx, not the clone. It counts only when an
                ' error is set and no id came back; an empty id without an error goes on to
                ' Exists, which reports the contact as missing.
                sId = getContactId(sEmail1, sFullName, sMode, sModeValue)
                If (mCPEx.HasError() And Len(sId) = 0) Then
                    lErr = mCPEx.Number
                    c_mCPEx.CopyError(mCPEx, True)
                    Exit Try
                End If

            End If

            ' Exists returns False for empty ids and for ids whose length is neither 36 nor 38, so
            ' such ids end here with eCPObjectDoesNotExist.
            If Not Exists(sId) Then
                lErr = CPErrors.eCPObjectDoesNotExist
                c_mCPEx.SetError(lErr, "Contact: " & sId & " does not exist")
            Else
                oContact.CPConnection = mCPCon
                oContactModified.CPConnection = mCPCon

                'Get the Contact properties
                oContactModified = oContact.GetContact(sId)
                ' The loaded record replaces oContactModified, but the status is read from
                ' oContact's exception, since oContact made the call.
                lErr = oContact.CPException.Number

                If (lErr = 0) Then
                    ' A contact element with no children leaves the record unchanged and returns
                    ' 0. A document with no contact element throws here, and the Catch turns that
                    ' into -9.
                    If (xDOMDoc.SelectSingleNode("//contact").HasChildNodes()) Then
                        oContact._Action = Base.BusinessBase.CPObjectAction.Edit

                        ' oContact is still an empty instance, so it holds only the values taken
                        ' from the XML. The loaded record is then updated using it.
                        lErr = oContact.SetPropertiesByXML((xDOMDoc.SelectSingleNode("//contact")).OuterXml, True)

                        If (lErr = 0) Then
                            lErr = oContactModified.UpdateContact(oContact)
                        Else
                            c_mCPEx.SetError(lErr, "Error in UpdateByXML.")
                        End If

                        ' Any nonzero status reaches this point, including a failed
                        ' SetPropertiesByXML, and records an error naming the contact.
                        If (lErr <> 0) Then
                            c_mCPEx.SetError(lErr, "Error in ApiContact.UpdateByXML for contact: " & oContact.Name)
                        Else
                            c_mCPEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Trace, "Successful updating contact: " & oContact.Name, "Update Contact")
                        End If
                    End If
                Else
                    c_mCPEx.SetError(lErr, "GetByXML: Error retrieving contact data.")
                End If
            End If

        Catch e As Exception
            c_mCPEx.CopyError(e)
            ' An exception never reports success: a zero status becomes -9, and an earlier nonzero
            ' code is kept.
            If lErr = 0 Then lErr = -9
        Finally
            ' Copying the clone back makes this call's errors visible through the instance's
            ' exception object after it returns.
            Me.mCPEx.CopyError(c_mCPEx)
            Me.mCPEx.WriteLogs()
            c_mCPEx.Dispose()
            xDOMDoc = Nothing
            oContact = Nothing
            oContactModified = Nothing
        End Try

        UpdateByXML = lErr

    End Function

    '**************************************************
    ' Exists()
    '
    ' Date: '6/20/2005
    ' Purpose: 
    '   Return if Contact exists
    '**************************************************
    Public Function Exists(Optional ByVal sId As String = "") As Boolean

        Dim o As System.Diagnostics.StackFrame = New System.Diagnostics.StackFrame
        Dim oParams As New ArrayList

        Try

            mCPEx.SetSource(o)

            ' 36 and 38 are the lengths of a GUID string without and with braces, the forms New
            ' Guid accepts below. Other lengths return False without setting an error.
            If (sId = String.Empty Or (sId.Length <> 38 And sId.Length <> 36)) Then
                Exists = False
                Exit Try
            End If

            If Not (COMUtility.IsValidId(sId, True)) Then
                Exists = False
                mCPEx.SetError(CPErrors.eCPInvalidInput, "Invalid or missing parameter.")
            Else
                _oLookup.CPConnection = mCPCon
                ' The id is sent as a typed Guid parameter, bound to the "?" placeholder in the
                ' count query.
                oParams.Add(New CPDBParameter("@ContactId", DbType.Guid, New Guid(sId)))
                Exists = _oLookup.exists("Select Count(Name) From Contact WITH (NOLOCK) Where ContactId = ?", oParams)
            End If

        Catch e As Exception
            ' Any failure, including a database error, returns False with the exception copied
            ' onto mCPEx.
            mCPEx.CopyError(e)
            Exists = False
        Finally
            mCPEx.WriteLogs()
        End Try

    End Function

   
    Public Function GetXMLStructure() As String

        ' Callers receive the contact template as text and can build input for UpdateByXML from
        ' it.
        GetXMLStructure = _ContactXMLTemplate.ToString

    End Function

    '**************************************************
    ' GetIdByUDFText()
    ' Purpose: Gets ContactId by UDFField/UDFValue combination
    ' Date:    3/13/2006
    '**************************************************
    Public Function GetIdByUDFText(ByVal sUDFField As String, ByVal sUDFValue As String) As String

        Dim o As System.Diagnostics.StackFrame = New System.Diagnostics.StackFrame
        Dim c_mCPEx As ApiException = Me.mCPEx.Clone
        Dim oDs As New DataSet
        Dim oLookup As New ApiLookup
        Dim sContactId As String = String.Empty

        Try
            c_mCPEx.SetSource(o)
            o = Nothing

            c_mCPEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Info, sUDFField, "sUDFField: ")
            c_mCPEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Info, sUDFValue, "sUDFValue: ")

            ' Either value being empty sets eCPInvalidInput and returns an empty id without
            ' querying.
            If (Len(sUDFField) = 0) Or (Len(sUDFValue) = 0) Then
                c_mCPEx.SetError(CPErrors.eCPInvalidInput)
                Exit Try
            End If

            oLookup.CPConnection = mCPCon
            ' The search is limited to the Contact entity, so only contact field values are
            ' matched.
            sContactId = oLookup.GetIdByUDFText(Albezo.CommonServices.Enumerations.CPEntity.Contact, sUDFField, sUDFValue)

            ' Any id returned with a lookup error is discarded, so callers see either a found id
            ' or an empty string.
            If oLookup.CPException.HasError Then
                c_mCPEx.CopyError(oLookup.CPException)
                sContactId = String.Empty
            End If

        Catch e As Exception
            sContactId = String.Empty
            c_mCPEx.CopyError(e)
        Finally
            ' The clone's errors and logs are moved onto the instance before the clone is
            ' disposed.
            Me.mCPEx.CopyError(c_mCPEx)
            Me.mCPEx.WriteLogs()
            c_mCPEx.Dispose()
            oLookup = Nothing
        End Try

        Return sContactId

    End Function

End Class
