' Updates and creates engagements from XML, looks up billing offices and fills in empty values
' after deserialization. Each public method clones this instance's exception object and works on a
' fresh ApiEngagement that uses this instance's connection. In its Finally block it merges the
' clone back into mCPEx and writes the logs. UpdateByXML first works out the main engagement id,
' then loads the stored record, applies the stored XML and then the incoming XML, and calls
' Update. CreateByXML requires a create action, resolves lookup ids, sets properties and calls
' Add. The OnDeserialized handler replaces Nothing strings and signatures after deserialization.
Imports System.Runtime.Serialization
Imports Albezo.GLOBALS.WSHeader
Imports Albezo.Base.UIBase
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.LegacyBusiness
Imports Albezo.Base.LegacyInterface
Imports Albezo.Base.BusinessServices
Imports Albezo.Framework.BusinessServices
Imports Albezo.CommonServices.Shared.NameValueLists
Imports Albezo.CysaLia.utils

Partial Public Class ApiEngagement
    Inherits APIEntityBase
    Implements IEngagementBase

#Region "APIEngagement Methods"

    ''' <summary>
    '''  Concrete Implementation of UpdateByXML
    ''' </summary>
    ''' <remarks>ApiEngagment is Unique in the sense that multiple sub-engagements and/or a main engagment 
    ''' can be created or updated in the context of adding or updating an engagment.  As such you can: 
    ''' a) pass in a sEngagemntId; when it is given it takes precedence over the main engagement tag, which is used only if sEngagementId is empty.
    ''' and b) Dupensifing the checking of a record has associated subtle nuances that CPBO takes care of for us. </remarks>
    Public Overloads Function UpdateByXML(ByVal sXML As String, Optional ByVal sEngagementId As String = "") As Integer
        ' Errors and logs from this call collect in a clone and reach mCPEx only in the Finally
        ' block, so a half-finished call still reports what it recorded.
        Dim mCPException As ApiException = Me.mCPEx.Clone
        Dim oApiEng As ApiEngagement
        ' -9 is the result when nothing later assigns iReturn, for example when XElement.Parse
        ' throws or the document has no child elements.
        Dim iReturn As Integer = -9

        Dim sMainEngId As String = String.Empty
        Dim sNewName As String = String.Empty
        Dim sNewUserDefinedEngagementId As String = String.Empty
        Dim sLookupField As String = String.Empty
        Dim sLookupValue As String = String.Empty

        Dim oElement As XElement
        Dim oTempNode As XElement

        Dim sSubEngAction As String = String.Empty
        Dim sExistingXML As String = String.Empty
        Dim oDoc As XElement
        Try

            mCPException.SetSource(New StackFrame)
            ' Changes go onto a new ApiEngagement, not onto Me. Me supplies only the connection, a
            ' fallback EngagementId and the logger.
            oApiEng = New ApiEngagement()
            oApiEng._Action = CPObjectAction.Update

            mCPException.SetLogs(CPLogLevelType.DebugInfo, sXML, "sXML:")
            mCPException.SetLogs(CPLogLevelType.DebugInfo, sEngagementId, "sEngagementId:")
            mCPException.SetLogs(CPLogLevelType.ReportAction, "Begin ApiEngagement.UpdateByXML", "UpdateByXML")

            ' strip an enclosing <root> element
            If sXML.LastIndexOf("/root") > 0 Then
                sXML = sXML.Replace("<root>", String.Empty)
                sXML = sXML.Replace("</root>", String.Empty)
            End If

            ' Malformed text makes Parse throw, which lands in the Catch block with iReturn still
            ' -9.
            oDoc = XElement.Parse(COMUtility.CleanXMLString(sXML))

            oApiEng._bUpdateFromXML = True
            ' Only a document with child elements reaches id resolution. Otherwise "Invalid xml
            ' string." is recorded with -9, and Exit Try skips the update.
            If Not oDoc Is Nothing And oDoc.HasElements Then
                oApiEng.CPConnection = Me.mCPCon

                oTempNode = oDoc.Element("action")
                If Not oTempNode Is Nothing Then
                    ' The action is compared in lower case. "2"/"update" and "9"/"unchange"
                    ' resolve a main id. Any other value, or no action element, skips resolution
                    ' but still continues to the lookup, SetPropertiesByXML and Update stage
                    ' below.
                    sSubEngAction = oTempNode.Value.ToString.ToLower

                    If (sSubEngAction = "2" Or sSubEngAction = "update") _
                        OrElse (sSubEngAction = "9" Or sSubEngAction = "unchange") Then

                        ' Id precedence: the sEngagementId argument, then <engagementid> in the
                        ' XML, then Me.EngagementId, and last a lookup by user-defined id, name or
                        ' UDF field.
                        If sEngagementId = String.Empty Then
                            If ( _
                                Not (oDoc.Element("engagementid") Is Nothing) _
                                ) Then
                                'if the main engagement-id was included in the xml, use that.
                                sMainEngId = oDoc.Element("engagementid").Value
                            End If
                        Else
                            'otherwise try to use the engagement-id sent to this wrapper func.
                            sMainEngId = sEngagementId
                        End If

                        ' Falls back to this instance's own id only when neither the argument nor
                        ' the XML supplied one.
                        If (sMainEngId.Length = 0 AndAlso (Not Me.EngagementId Is Nothing AndAlso Me.EngagementId.Length <> 0)) Then
                            ' CP-22622 API GetByXml is not loading object model properly
                            ' GetByXM(..) must call to get Engagement Details
                            sMainEngId = Me.EngagementId
                        End If


                        If sMainEngId.Length > 0 Then ' DO this only if we found a sEngagementId or engagementid in the xml.
                            ' Only update actions record an invalid explicit id, as -7 with the
                            ' engagementid element removed. For "unchange" the invalid id is
                            ' passed over and no EngagementId is set.
                            If Not COMUtility.IsValidId(sMainEngId, True) Then
                                If (sSubEngAction = "2" Or sSubEngAction = "update") Then
                                    iReturn = -7
                                    If Not (oDoc.Element("engagementid") Is Nothing) Then
                                        oDoc.Element("engagementid").Remove()
                                    End If
                                    mCPException.SetError(iReturn, "The main engagement id is missing or not correct.")
                                End If
                            Else ' if we have an engid, get the object.
                                'seteng properties by xml for existing engid.
                                oApiEng.EngagementId = sMainEngId

                                'begin-- added to solve clients/contact empty error messgae in update case.
                                If (sSubEngAction = "2" OrElse sSubEngAction = "update") Then
                                    If (oDoc.Element("engagementid") Is Nothing) Then
                                        oTempNode = New XElement("engagementid")
                                        oTempNode.Value = sMainEngId
                                        oDoc.Add(oTempNode)
                                    Else
                                        oDoc.Element("engagementid").Value = sMainEngId
                                    End If
                                    iReturn = oApiEng.GetById(sMainEngId)
                                    'end-- added to solve clients/contact empty error messgae in update case.
                                    oApiEng.bUpdateEng = True
                                End If
                            End If
                        Else
                            ' The AndAlso chain checks each level, so a missing additionalinfo,
                            ' pkfields or entity leaves sLookupField empty instead of throwing.
                            If ( _
                                Not (oDoc.Element("additionalinfo") Is Nothing) _
                                AndAlso (Not (oDoc.Element("additionalinfo").Element("pkfields") Is Nothing) _
                                AndAlso (Not (oDoc.Element("additionalinfo").Element("pkfields").Element("entity") Is Nothing)))) Then
                                sLookupField = oDoc.Element("additionalinfo").Element("pkfields").Element("entity").Value

                            End If
                            If Len(sLookupField) > 0 Then
                                sLookupField = sLookupField.ToLower
                                ' The entity name is lower-cased and then capitalised, e.g.
                                ' "CLIENTCODE" becomes "Clientcode". That text must match the name
                                ' attribute of a cptext element under udf/fields/fielditem.
                                sLookupField = sLookupField.Substring(0, 1).ToUpper & _
                                    sLookupField.Substring(1)
                                oElement = System.Xml.XPath.Extensions.XPathSelectElement( _
                                    oDoc, "//udf/fields/fielditem/cptext[@name='" & sLookupField & "']")
                                ' CStr of a missing attribute gives Nothing, which If turns into
                                ' an empty string, so a cptext without a value attribute counts as
                                ' no lookup value.
                                If Not oElement Is Nothing Then sLookupValue = If(CStr(oElement.Attribute("value")), String.Empty)
                            End If

                            If Not (oDoc.Element("userdefinedengagementid") Is Nothing) Then sNewUserDefinedEngagementId = Trim(oDoc.Element("userdefinedengagementid").Value)
                            If Not (oDoc.Element("name") Is Nothing) Then sNewName = Trim(oDoc.Element("name").Value)

                            ' getEngagementId runs only with a user-defined id, a name, or a
                            ' complete field/value pair. Otherwise sMainEngId stays empty and the
                            ' IsValidId check below decides.
                            If ( _
                                ( _
                                    sNewUserDefinedEngagementId.Length > 0 _
                                    OrElse sNewName.Length > 0 _
                                ) _
                                OrElse (
                                    sLookupField.Length > 0 _
                                    AndAlso sLookupValue.Length > 0 _
                                ) _
                            ) Then
                                'split-- want to get engagementId whether the user introduced UserDefinedEngagementId/EngagementName to update.
                                sMainEngId = getEngagementId(sNewUserDefinedEngagementId, sNewName, sLookupField, sLookupValue)
                            End If ' udei and engname check

                            ' Same handling as the explicit-id branch, but IsValidId gets False
                            ' and a failed update returns -10 instead of -7, which separates a
                            ' failed lookup from a bad supplied id.
                            If Not COMUtility.IsValidId(sMainEngId, False) Then
                                If (sSubEngAction = "2" Or sSubEngAction = "update") Then
                                    iReturn = -10
                                    If Not oDoc.Element("engagementid") Is Nothing Then
                                        oDoc.Element("engagementid").Remove()
                                    End If
                                    mCPException.SetError(iReturn, "The main engagement id is missing or not correct.")
                                End If
                            Else ' if we have an engid, get the object.
                                'seteng properties by xml for existing engid.
                                oApiEng.EngagementId = sMainEngId
                                'begin-- added to solve clients/contact empty error messgae in update case.
                                If (sSubEngAction = "2" OrElse sSubEngAction = "update") Then
                                    If (oDoc.Element("engagementid") Is Nothing) Then
                                        oTempNode = New XElement("engagementid")
                                        oTempNode.Value = sMainEngId
                                        oDoc.Add(oTempNode)
                                    Else
                                        oDoc.Element("engagementid").Value = sMainEngId
                                    End If
                                    iReturn = oApiEng.GetById(sMainEngId)

                                    'end-- added to solve clients/contact empty error messgae in update case.
                                    oApiEng.bUpdateEng = True
                                End If
                            End If
                        End If
                    End If
                End If
            Else

                mCPException.SetError(iReturn, "Invalid xml string.", False)
                Exit Try
            End If
            ' Errors on either the worker or this call's clone, from id resolution or GetById,
            ' stop the call before any property is set.
            If Not oApiEng.CPException.HasError AndAlso Not mCPException.HasError Then
                If (Not oDoc Is Nothing And oDoc.HasElements) Then
                    ' Lookup ids in the XML are resolved before any property pass; if that reports
                    ' an error, both SetPropertiesByXML passes are skipped.
                    iReturn = oApiEng.GetSetLookupIdsInXml(oDoc)
                    If (Not oApiEng.CPException.HasError) Then
                        'begin-- fixed main engagement empty updation issue.
                        If (oApiEng.EngagementId <> "") Then
                            oApiEng._Sub_EngId = oApiEng.EngagementId
                        End If

                        'end--- fixed main engagement empty updation issue.
                        If (oApiEng._Sub_EngId <> "") Then
                            oApiEng.EngagementId = oApiEng._Sub_EngId
                            ' The worker's GetByXML returns the stored engagement as XML, which
                            ' may again be wrapped in root.
                            sExistingXML = oApiEng.GetByXML("", oApiEng._Sub_EngId)
                        End If
                        If (sExistingXML <> "") Then
                            If sExistingXML.LastIndexOf("/root") > 0 Then
                                sExistingXML = sExistingXML.Replace("<root>", String.Empty)
                                sExistingXML = sExistingXML.Replace("</root>", String.Empty)
                            End If

                            iReturn = oApiEng.SetPropertiesByXML(XElement.Parse(sExistingXML), True)
                        End If

                        If (Not (oApiEng.CPException.HasError)) Then
                            iReturn = oApiEng.SetPropertiesByXML(oDoc)
                        End If
                    End If
                    ' A failure in the lookups or in either pass is reported as a
                    ' SetPropertiesByXML error, and Update is not called.
                    If oApiEng.CPException.HasError Then
                        mCPException.SetError(iReturn, "Error in call to SetPropertiesByXML.")
                    Else ' engagement xml in sane

                        iReturn = oApiEng.Update()
                        If oApiEng.CPException.HasError Then
                            ' A failed Update is recorded as a warning, whereas CreateByXML
                            ' records a failed Add as an error.
                            mCPException.SetWarnings(iReturn, "Error in updating engagement.")
                        Else
                            mCPException.SetLogs(CPLogLevelType.ReportAction, _
                                "Successful updating engagement: " & oApiEng.Name, "Update Engagement")
                        End If
                    End If
                End If
            Else
                mCPException.SetError(iReturn, "GetByXML: Error retrieving engagement data.")
            End If

        Catch ex As Exception
            ' Any exception, including a parse failure, is captured in the clone, and iReturn
            ' keeps whatever value it last had.
            mCPException.CopyError(ex)
        Finally
            ' Runs on every path, including Exit Try and exceptions, so the result is always
            ' assigned and the logs are always written.
            UpdateByXML = iReturn
            Me.mCPEx.CopyError(mCPException)
            Me.mCPEx.WriteLogs()
            mCPException.Dispose()
            oApiEng = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Delegates to ApiLookup on this connection. It returns Nothing rather than a partial DataSet
    ''' when the lookup reports an error or throws.
    ''' </summary>
    Public Overloads Function GetBillingOffices(Optional ByVal sBillingOfficeId As String = "") As DataSet
        Dim mCPException As ApiException = Me.mCPEx.Clone
        Dim ds As New DataSet
        Dim oLookup As ApiLookup

        Try
            mCPException.SetSource(New StackFrame)
            mCPException.SetLogs(CPLogLevelType.DebugInfo, sBillingOfficeId, "sBillingOfficeId: ")

            oLookup = New ApiLookup
            oLookup.CPConnection = Me.mCPCon

            ds = oLookup.GetBillingOffices(sBillingOfficeId)
            If oLookup.CPException.HasError Then
                ' The lookup's error is copied into this call's clone so that the Finally block
                ' passes it on to mCPEx.
                mCPException.CopyError(oLookup.CPException, False)
                ds = Nothing
            End If
        Catch ex As Exception
            ds = Nothing
            mCPException.CopyError(ex)
        Finally
            Me.mCPEx.CopyError(mCPException)
            Me.mCPEx.WriteLogs()
            mCPException.Dispose()
            oLookup = Nothing
        End Try

        Return ds
    End Function

#Region "Api wrapper funtions to return XML instead of dataSet objects"


    ''' <summary>
    ''' Runs after deserialization. It replaces any signature or listed string property left Nothing
    ''' with a new Signature or an empty string, so later code can use them without null checks.
    ''' </summary>
    <OnDeserialized>
    Private Sub OnDeserialized(ByVal context As StreamingContext)

        If Me._CreatedBy Is Nothing Then Me._CreatedBy = New Signature
        If Me._UpdatedBy Is Nothing Then Me._UpdatedBy = New Signature

        '-- Strings
        If Me.AlternateName Is Nothing Then Me.AlternateName = String.Empty
        If Me.AuditDetail Is Nothing Then Me.AuditDetail = String.Empty
        If Me.BillingCurrency Is Nothing Then Me.BillingCurrency = String.Empty
        If Me.BillingType Is Nothing Then Me.BillingType = String.Empty
        If Me.ContractNumber Is Nothing Then Me.ContractNumber = String.Empty
        If Me.ContractType Is Nothing Then Me.ContractType = String.Empty
        If Me.Description Is Nothing Then Me.Description = String.Empty
        If Me.EngagementId Is Nothing Then Me.EngagementId = String.Empty
        If Me.EngagementStatus Is Nothing Then Me.EngagementStatus = String.Empty
        If Me.ExpenseBillingType Is Nothing Then Me.ExpenseBillingType = String.Empty
        If Me.ExpenseGLA Is Nothing Then Me.ExpenseGLA = String.Empty
        If Me.InvoiceComments Is Nothing Then Me.InvoiceComments = String.Empty
        If Me.Name Is Nothing Then Me.Name = String.Empty
        If Me.OtherBillingInformation Is Nothing Then Me.OtherBillingInformation = String.Empty
        If Me.PaymentTerms Is Nothing Then Me.PaymentTerms = String.Empty
        If Me.sxmlUDF Is Nothing Then Me.sxmlUDF = String.Empty
        If Me.UserDefinedEngagementId Is Nothing Then Me.UserDefinedEngagementId = String.Empty
    End Sub

#End Region

#End Region

End Class

Partial Public Class ApiEngagement
    'Wrapper functions

#Region "Additional ApiEngagementMethods"

    ''' <summary>
    ''' Returns the _EngagementXMLTemplate field unchanged.
    ''' </summary>
    Public Function GetXMLStructure() As String
        Return _EngagementXMLTemplate
    End Function

    ''' <summary>
    '''  Concrete Implemetation of CreateByXML
    ''' </summary>
    ''' <remarks>Contains several subtle differences over the base calls.</remarks>
    Public Function CreateByXML(ByVal sXML As String, Optional ByRef sId As String = "") As Integer
        ' sId goes to Add and, being ByRef, the caller sees whatever Add leaves in it.
        Dim mCPException As ApiException = Me.mCPEx.Clone
        Dim oApiEng As ApiEngagement
        ' Stays -9, with no error recorded, when the document has no child elements, because both
        ' guarded blocks below are then skipped.
        Dim iReturn As Integer = -9
        Dim sAction As String = String.Empty

        Dim oDoc As XElement
        Dim oTempNode As XElement
        Try
            mCPException.SetSource(New StackFrame)

            mCPException.SetLogs(CPLogLevelType.DebugInfo, sXML, "sXML:")
            mCPException.SetLogs(CPLogLevelType.ReportAction, "Begin ApiEngagement.CreateByXML", "CreateByXML")

            ' Connection and flags are set on this worker only after the action check, so a
            ' rejected action never configures it.
            oApiEng = New ApiEngagement()


            ' strip an enclosing <root> element
            If sXML.LastIndexOf("/root") > 0 Then
                sXML = sXML.Replace("<root>", String.Empty)
                sXML = sXML.Replace("</root>", String.Empty)
            End If

            oDoc = XElement.Parse(COMUtility.CleanXMLString(sXML))

            ' The action must be "1" or "create", in any case. A missing or different action
            ' returns -850 with an empty message, and Exit Try skips all later steps.
            If Not oDoc Is Nothing And oDoc.HasElements Then

                oTempNode = oDoc.Element("action")
                If Not oTempNode Is Nothing Then
                    sAction = oTempNode.Value.ToString.ToLower

                    If (sAction <> "1" And sAction <> "create") Then
                        iReturn = -850
                        mCPException.SetError(iReturn, "", False)
                        Exit Try
                    End If
                Else
                    iReturn = -850
                    mCPException.SetError(iReturn, "", False)
                    Exit Try
                End If
            End If

            oApiEng.CPConnection = Me.mCPCon
            ' bUpdateEng is set True for creation as well, matching the flag set after GetById in
            ' the update path.
            oApiEng.bUpdateEng = True


            If Not oDoc Is Nothing And oDoc.HasElements Then
                ' _Action becomes Add before GetSetLookupIdsInXml runs; the update path sets
                ' Update when the worker is constructed.
                oApiEng._Action = CPObjectAction.Add
                iReturn = oApiEng.GetSetLookupIdsInXml(oDoc)
                If Not oApiEng.CPException.HasError Then
                    iReturn = oApiEng.SetPropertiesByXML(oDoc)
                End If

                ' An error from either the lookups or SetPropertiesByXML stops the call before
                ' Add.
                If oApiEng.CPException.HasError Then
                    mCPException.SetError(iReturn, "Error in call to SetPropertiesByXML.")
                Else
                    iReturn = oApiEng.Add(sId)
                    If oApiEng.CPException.HasError Then
                        ' A failed Add is an error here, not a warning as in UpdateByXML.
                        mCPException.SetError(iReturn, "Error in CreateByXML")
                    Else
                        mCPException.SetLogs(CPLogLevelType.ReportAction, "Successful creating engagement/sub objects: " & oApiEng.Name, "Create engagement")
                    End If
                End If
            End If

        Catch ex As Exception
            mCPException.CopyError(ex)
        Finally
            ' Runs on every path, so -850, -9 or Add's result always reaches the caller, and the
            ' logs are written.
            CreateByXML = iReturn
            Me.mCPEx.CopyError(mCPException)
            Me.mCPEx.WriteLogs()
            mCPException.Dispose()
            oDoc = Nothing
            oApiEng = Nothing
        End Try

    End Function

#End Region

End Class
