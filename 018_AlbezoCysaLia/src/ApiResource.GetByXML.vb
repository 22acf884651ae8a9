' Fills an XML template with one resource's stored data and returns the filled document as a
' string. GetByXML takes the resource id from its argument, from the template's first resourceid
' element, or from this object's own ResourceId. It loads the record into a separate ApiResource
' over the shared connection, then walks the children of the template's resource element and
' writes values into each child by name. Nested groups such as address and payroll are walked the
' same way, while roles, features and rates are cleared and rebuilt from lists. Warnings and
' errors build up on a clone of the shared exception object, which the Finally block copies back
' and logs.
Imports System.Xml
Imports Albezo.CommonServices
Imports Albezo.CommonServices.Enumerations
Imports Albezo.BusinessBase
Imports Albezo.BusinessServices
Imports System.Runtime.InteropServices
Imports Albezo.UIBase

Partial Public Class ApiResource
    Inherits APIEntityBase
    Implements Base.BusinessBase.IResourceBase

#Region " IResourceBase Implementations "

    ''' <summary>
    ''' "Factory"-method for retrieving a resource via XML.
    ''' </summary>
    ''' <param name="sXML">A singular xml-sihouette containing the data returned by this method (used as a template); optional.</param>
    ''' <param name="sResourceId">Identifier for the resource to retrieve, optional if <paramref name="sXML">xml</paramref> contains a resource ResourceId element.</param>
    ''' <returns>XML encapsulation of the resource-data</returns>
    Public Function GetByXML(ByVal sXML As String, Optional ByVal sResourceId As String = "") As String Implements Base.BusinessBase.IResourceBase.GetByXML
        ' These hold the first element of each group name anywhere in the template, looked up when
        ' the outer loop reaches the matching child; the roles and features cases share
        ' subRoleFeatures.
        Dim subPayroll As XmlNode
        Dim subRoleFeatures As XmlNode
        Dim subAddress As XmlNode

        Dim xmlThisDoc As XmlDocument = New XmlDocument
        Dim lErr As Integer
        ' Working on a clone keeps this call's warnings and errors apart from mCPEx until the
        ' Finally block copies them back with CopyError and writes the logs, on success and
        ' failure alike.
        Dim ocpEx As ApiException = mCPEx.Clone()
        ' The record is read into a fresh instance rather than into this one, so this object's own
        ' fields stay as they were; only _Action is changed on this object.
        Dim oResourceAPI As ApiResource = New ApiResource()
        Dim sThisResourceId As String = String.Empty
        ' This starting status is overwritten by -7 for a missing id or by the result of GetById.
        lErr = -9
        ' Holds the caller's original argument as the return value. It is replaced by the filled
        ' document only once the fill loop has run, so an early exit returns sXML exactly as
        ' passed, including an empty string, even though sXML itself may have been swapped for the
        ' default structure below.
        Dim xml As String = sXML
        ' thisNodes, subNodes and resourceNodes are reassigned to the current element's live child
        ' list just before each identity-field call.
        Dim thisNodes As XmlNodeList = Nothing, subNodes As XmlNodeList = Nothing, resourceNodes As XmlNodeList = Nothing

        Try
            'reset error handling
            ocpEx.SetSource(New StackFrame)
            ' Marks this object as performing a read while the call runs.
            _Action = Albezo.Base.BusinessBase.CPObjectAction.Read

            'if no xml provided, pull the xml structure
            If sXML = String.Empty Then sXML = GetXMLStructure()
            'load the xml structure
            xmlThisDoc.LoadXml(COMUtility.CleanXMLString(sXML))
            'if resource is not provided look for it in the provided xml
            If sResourceId = String.Empty Then
                ' The XPath //resourceid returns the first resourceid element in document order at
                ' any depth, not only a direct child of resource.
                If xmlThisDoc.SelectSingleNode("//resourceid") IsNot Nothing Then
                    ' InnerXml is taken as it stands, so an empty resourceid element yields an
                    ' empty id and the code falls through to the fallback below.
                    sThisResourceId = xmlThisDoc.SelectSingleNode("//resourceid").InnerXml
                End If
            Else
                sThisResourceId = sResourceId
                COMUtility.IsValidId(sThisResourceId, False)
            End If

            ' Last fallback: when neither the argument nor the template gave an id, this
            ' instance's own ResourceId is used if it is set. For example, with sResourceId empty,
            ' no resourceid element in the template and ResourceId "R1" on this object, record R1
            ' is loaded.
            If sThisResourceId.Length = 0 AndAlso ResourceId IsNot Nothing AndAlso ResourceId.Length <> 0 Then
                sThisResourceId = ResourceId
            End If

            ' With no id from any source, no read is attempted; -7 is recorded as a warning rather
            ' than an error, and the original sXML is returned.
            If sThisResourceId.Length = 0 Then
                lErr = -7
                ocpEx.SetWarnings(lErr, "Invalid or missing parameter: sResourceId")
            Else
                'populate the response data
                oResourceAPI.CPConnection = mCPCon 'pass the parent CPConn
                ' GetById loads the record into the fresh instance, which shares this object's
                ' connection. A result of 0 counts as success, and any other value is logged below
                ' as an error under that same code.
                lErr = oResourceAPI.GetById(sThisResourceId)
                If lErr = 0 Then
                    ' If the template's resource element has no children, nothing is filled and
                    ' the original argument is returned, because xml is reassigned only inside
                    ' this branch.
                    If xmlThisDoc.SelectSingleNode("//resource").HasChildNodes Then
                        'loop through each xml-element that is supposed to populate the resource
                        For Each thisEl As XmlNode In xmlThisDoc.SelectSingleNode("//resource").ChildNodes
                            'use the element's child-nodes for updating (arrays or collections)
                            thisNodes = thisEl.ChildNodes
                            'use the node's name to determine which data to set
                            Select Case thisEl.Name
                                ' Each case matches a child element by its exact name, and
                                ' children whose names match no case keep their template content.
                                ' Scalar values go to InnerText, which replaces any child markup
                                ' the template element held.
                                Case "createdbyid"
                                    thisEl.InnerText = oResourceAPI.CreatedBy.ActionPerson.Id
                                Case "createdon"
                                    ' ToShortDateString formats with the current culture, so the
                                    ' day and month order in the output depends on the server's
                                    ' settings.
                                    thisEl.InnerText = oResourceAPI.CreatedBy.ActionDate.ToShortDateString
                                Case "deleted"
                                    thisEl.InnerText = oResourceAPI.Deleted.ToString
                                Case "updatedbyid"
                                    ' The updater id is written only when IsValidId accepts it;
                                    ' otherwise the template's text stays.
                                    If COMUtility.IsValidId(oResourceAPI.UpdatedBy.ActionPerson.Id, False) Then
                                        thisEl.InnerText = oResourceAPI.UpdatedBy.ActionPerson.Id
                                    End If
                                Case "updatedon"
                                    ' 1/1/1753 acts as the floor for a date that has been set. A
                                    ' default Date of 1/1/0001 fails this test and leaves the
                                    ' template text unchanged, while any later date is written in
                                    ' short form.
                                    If IsDate(oResourceAPI.UpdatedBy.ActionDate) AndAlso oResourceAPI.UpdatedBy.ActionDate > #1/1/1753# Then
                                        thisEl.InnerText = oResourceAPI.UpdatedBy.ActionDate.ToShortDateString
                                    End If
                                Case "resourceid"
                                    thisEl.InnerText = oResourceAPI.ResourceId
                                Case "resourcetype"
                                    thisEl.InnerText = oResourceAPI.ResourceType
                                Case "firstname"
                                    ' Optional text fields are written only when non-empty, so the
                                    ' template's own text serves as the default for blanks. Fields
                                    ' such as resourcetype, sqluserid and mailurl are written
                                    ' unconditionally, so an empty value clears the template's
                                    ' text.
                                    If oResourceAPI.FirstName <> String.Empty Then
                                        thisEl.InnerText = oResourceAPI.FirstName
                                    End If
                                Case "middlename"
                                    If oResourceAPI.MiddleName <> String.Empty Then
                                        thisEl.InnerText = oResourceAPI.MiddleName
                                    End If
                                Case "lastname"
                                    If oResourceAPI.LastName <> String.Empty Then
                                        thisEl.InnerText = oResourceAPI.LastName
                                    End If
                                Case "description"
                                    If oResourceAPI.Description <> String.Empty Then
                                        thisEl.InnerText = oResourceAPI.Description
                                    End If
                                Case "title"
                                    If oResourceAPI.Title <> String.Empty Then
                                        thisEl.InnerText = oResourceAPI.Title
                                    End If
                                Case "titleeffectivedate"
                                    If IsDate(oResourceAPI.TitleEffectiveDate) AndAlso oResourceAPI.TitleEffectiveDate > #1/1/1753# Then
                                        thisEl.InnerText = oResourceAPI.TitleEffectiveDate.ToShortDateString
                                    End If
                                Case "userdefinedresourceid"
                                    If oResourceAPI.UserDefinedResourceId <> String.Empty Then
                                        thisEl.InnerText = oResourceAPI.UserDefinedResourceId
                                    End If
                                Case "alternatename"
                                    If oResourceAPI.AlternateName <> String.Empty Then
                                        thisEl.InnerText = oResourceAPI.AlternateName
                                    End If
                                Case "sqluserid"
                                    thisEl.InnerText = oResourceAPI.SQLUserId
                                Case "ntuserid"
                                    If oResourceAPI.NTUserId <> String.Empty Then
                                        thisEl.InnerText = oResourceAPI.NTUserId
                                    End If
                                Case "licensed"
                                    thisEl.InnerText = oResourceAPI.Licensed.ToString
                                Case "employeetype"
                                    thisEl.InnerText = oResourceAPI.EmployeeType
                                Case "signature"
                                    If oResourceAPI.Signature <> String.Empty Then
                                        thisEl.InnerText = oResourceAPI.Signature
                                    End If
                                Case "allowgaps"
                                    thisEl.InnerText = oResourceAPI.AllowGaps.ToString
                                Case "mailurl"
                                    thisEl.InnerText = oResourceAPI.MailURL
                                Case "primaryfunction"
                                    'either OLDID or NEWID is supported, so a customized ID extraction and lookup to the node locator is performed
                                    COMUtility.AssignIdentityFieldValues(thisNodes, oResourceAPI.PrimaryFunction, False)
                                Case "primaryfunceffectivedate"
                                    If IsDate(oResourceAPI.PrimaryFuncEffectiveDate) AndAlso oResourceAPI.PrimaryFuncEffectiveDate > #1/1/1753# Then
                                        thisEl.InnerText = oResourceAPI.PrimaryFuncEffectiveDate.ToShortDateString
                                    End If
                                Case "globalworkgroup"
                                    ' Identity fields are filled through the element's child nodes
                                    ' rather than its text, so the template must hold the
                                    ' sub-elements the helper fills. The third argument is True
                                    ' for workgroup, reportsto and the approver fields, and False
                                    ' for the others.
                                    COMUtility.AssignIdentityFieldValues(thisNodes, oResourceAPI.GlobalWorkgroup, False)
                                Case "workgroup"
                                    COMUtility.AssignIdentityFieldValues(thisNodes, oResourceAPI.Workgroup, True)
                                Case "reportsto"
                                    COMUtility.AssignIdentityFieldValues(thisNodes, oResourceAPI.ReportsTo, True)
                                Case "organizationalinfoeffectivedate"
                                    If IsDate(oResourceAPI.OrganizationalInfoEffectiveDate) AndAlso oResourceAPI.OrganizationalInfoEffectiveDate > #1/1/1753# Then
                                        thisEl.InnerText = oResourceAPI.OrganizationalInfoEffectiveDate.ToShortDateString
                                    End If
                                Case "language"
                                    thisEl.InnerText = oResourceAPI.Language
                                Case "basecurrency"
                                    thisEl.InnerText = oResourceAPI.BaseCurrency
                                Case "industryexperience"
                                    thisEl.InnerText = CStr(oResourceAPI.IndustryExperience)
                                Case "hiredate"
                                    ' No floor check is applied here, so a default hire date comes
                                    ' out as 1/1/0001 in short form.
                                    thisEl.InnerText = oResourceAPI.HireDate.ToShortDateString
                                Case "terminationdate"
                                    ' Unlike the top-level dates above, this test uses >=, so a
                                    ' termination date of exactly 1/1/1753 is written, while the
                                    ' same value in updatedon or titleeffectivedate is skipped.
                                    If oResourceAPI.TerminationDate >= #1/1/1753# Then
                                        thisEl.InnerText = oResourceAPI.TerminationDate.ToShortDateString
                                    End If
                                Case "costcenter"
                                    COMUtility.AssignIdentityFieldValues(thisNodes, oResourceAPI.CostCenter, False)
                                Case "timeapprover"
                                    COMUtility.AssignIdentityFieldValues(thisNodes, oResourceAPI.TimeApprover, True)
                                Case "delegatetimeapprover"
                                    COMUtility.AssignIdentityFieldValues(thisNodes, oResourceAPI.DelegateTimeApprover, True)
                                Case "timeapprovaldelegated"
                                    thisEl.InnerText = oResourceAPI.TimeApprovalDelegated.ToString
                                Case "expenseapprover"
                                    COMUtility.AssignIdentityFieldValues(thisNodes, oResourceAPI.ExpenseApprover, True)
                                Case "delegateexpenseapprover"
                                    COMUtility.AssignIdentityFieldValues(thisNodes, oResourceAPI.DelegateExpenseApprover, True)
                                Case "expenseapprovaldelegated"
                                    thisEl.InnerText = oResourceAPI.ExpenseApprovalDelegated.ToString
                                Case "inout"
                                    thisEl.InnerText = oResourceAPI.InOut.ToString
                                Case "inoutmsg"
                                    If oResourceAPI.InOutMsg <> String.Empty Then
                                        thisEl.InnerText = oResourceAPI.InOutMsg
                                    End If
                                Case "timezone"
                                    COMUtility.AssignIdentityFieldValues(thisNodes, oResourceAPI.TimeZone, False)
                                Case "exemptfromresrequest"
                                    thisEl.InnerText = oResourceAPI.ExemptFromResRequest.ToString
                                Case "managepersonalportal"
                                    thisEl.InnerText = oResourceAPI.ManagePersonalPortal.ToString
                                Case "roles"
                                    ' //roles finds the first roles element in the whole document,
                                    ' which is normally the element being visited. RemoveAll drops
                                    ' its children and attributes, so the rebuild never doubles
                                    ' entries that were already in the template.
                                    subRoleFeatures = xmlThisDoc.SelectSingleNode("//roles") 'get the sub-node for editing 
                                    subRoleFeatures.RemoveAll() 'cleaning node data to avoid duplicates
                                    ' With an empty role list, the element is left empty rather
                                    ' than keeping any template placeholders. Otherwise
                                    ' GetListOfRolesFeaturesNodes adds entries named role under
                                    ' the cleared node.
                                    If oResourceAPI.ResourceRoles.Count > 0 Then
                                        GetListOfRolesFeaturesNodes(xmlThisDoc, subRoleFeatures, oResourceAPI.ResourceRoles, "role")
                                    End If
                                Case "features"
                                    ' Features follow the same clear-and-rebuild pattern, with
                                    ' entries named feature.
                                    subRoleFeatures = xmlThisDoc.SelectSingleNode("//features") 'get the sub-node for editing 
                                    subRoleFeatures.RemoveAll() 'cleaning node data to avoid duplicates
                                    If oResourceAPI.ResourceFeatures.Count > 0 Then
                                        GetListOfRolesFeaturesNodes(xmlThisDoc, subRoleFeatures, oResourceAPI.ResourceFeatures, "feature")
                                    End If
                                Case "udf"
                                    ' The stored UDF XML is parsed into its own document, and the
                                    ' inner markup of its first udf element replaces this
                                    ' element's content. An empty string leaves the template's udf
                                    ' as it is, and malformed UDF XML throws and is caught below.
                                    If oResourceAPI.sxmlUDF <> String.Empty Then
                                        Dim xmlThisDocUDF As XmlDocument = New XmlDocument
                                        xmlThisDocUDF.LoadXml(oResourceAPI.sxmlUDF)
                                        thisEl.InnerXml = xmlThisDocUDF.SelectSingleNode("//udf").InnerXml
                                    End If
                                Case "address"
                                    ' The address child is filled one level down by the same
                                    ' name-matching rules, reading from oResourceAPI.Address;
                                    ' children with unmatched names keep their template text.
                                    subAddress = xmlThisDoc.SelectSingleNode("//address") 'get the sub-node for editing 
                                    'update child nodes
                                    If subAddress.HasChildNodes Then
                                        For Each adrsubel As XmlNode In subAddress.ChildNodes
                                            Select Case adrsubel.Name
                                                Case "updatedbyid"
                                                    If COMUtility.IsValidId(oResourceAPI.Address.UpdatedBy.ActionPerson.Id, False) Then
                                                        adrsubel.InnerText = oResourceAPI.Address.UpdatedBy.ActionPerson.Id
                                                    End If
                                                Case "updatedon"
                                                    ' The floor test here uses >=, as for
                                                    ' terminationdate, so 1/1/1753 itself is written.
                                                    If oResourceAPI.Address.UpdatedBy.ActionDate >= #1/1/1753# Then
                                                        adrsubel.InnerText = oResourceAPI.Address.UpdatedBy.ActionDate.ToShortDateString
                                                    End If
                                                Case "deleted"
                                                    adrsubel.InnerText = oResourceAPI.Address.Deleted.ToString
                                                Case "addressline"
                                                    If oResourceAPI.Address.AddressLine <> String.Empty Then
                                                        adrsubel.InnerText = oResourceAPI.Address.AddressLine
                                                    End If
                                                Case "city"
                                                    If oResourceAPI.Address.City <> String.Empty Then
                                                        adrsubel.InnerText = oResourceAPI.Address.City
                                                    End If
                                                Case "stateprovince"
                                                    ' subNodes is taken from each element's own
                                                    ' children, which may be an empty list.
                                                    subNodes = adrsubel.ChildNodes
                                                    ' Like the top-level identity fields, these three
                                                    ' are filled through the address sub-element's own
                                                    ' children.
                                                    COMUtility.AssignIdentityFieldValues(subNodes, oResourceAPI.Address.StateProvince, False)
                                                Case "country"
                                                    subNodes = adrsubel.ChildNodes
                                                    COMUtility.AssignIdentityFieldValues(subNodes, oResourceAPI.Address.Country, False)
                                                Case "location"
                                                    subNodes = adrsubel.ChildNodes
                                                    COMUtility.AssignIdentityFieldValues(subNodes, oResourceAPI.Address.Location, False)
                                                Case "postalcode"
                                                    If oResourceAPI.Address.PostalCode <> String.Empty Then
                                                        adrsubel.InnerText = oResourceAPI.Address.PostalCode
                                                    End If
                                                Case "resourceid"
                                                    adrsubel.InnerText = oResourceAPI.Address.ResourceId
                                                Case "homephone"
                                                    If oResourceAPI.Address.HomePhone <> String.Empty Then
                                                        adrsubel.InnerText = oResourceAPI.Address.HomePhone
                                                    End If
                                                Case "cellphone"
                                                    If oResourceAPI.Address.CellPhone <> String.Empty Then
                                                        adrsubel.InnerText = oResourceAPI.Address.CellPhone
                                                    End If
                                                Case "email"
                                                    If oResourceAPI.Address.Email <> String.Empty Then
                                                        adrsubel.InnerText = oResourceAPI.Address.Email
                                                    End If
                                                Case "showcell"
                                                    adrsubel.InnerText = oResourceAPI.Address.ShowCell.ToString
                                                Case "showhome"
                                                    adrsubel.InnerText = oResourceAPI.Address.ShowHome.ToString
                                                Case "showpager"
                                                    adrsubel.InnerText = oResourceAPI.Address.ShowPager.ToString
                                                Case "bypassmetadatacheck"
                                                    ' The flag is passed to BypassMetadataCheckConvert
                                                    ' as a string, together with False, and CStr turns
                                                    ' the helper's result back into the element's text.
                                                    adrsubel.InnerText = CStr(BypassMetadataCheckConvert(oResourceAPI.Address.BypassMetadataCheck.ToString, False))
                                            End Select
                                        Next
                                    End If
                                Case "payroll"
                                    ' Payroll children are filled one level down by the same
                                    ' name-matching rules, reading from oResourceAPI.Payroll.
                                    subPayroll = xmlThisDoc.SelectSingleNode("//payroll") 'get the sub-node for editing 
                                    'update child nodes
                                    If subPayroll.HasChildNodes Then
                                        For Each pSubEl As XmlNode In subPayroll.ChildNodes
                                            Select Case pSubEl.Name
                                                Case "updatedbyid"
                                                    If COMUtility.IsValidId(oResourceAPI.Payroll.UpdatedBy.ActionPerson.Id, False) Then
                                                        pSubEl.InnerText = oResourceAPI.Payroll.UpdatedBy.ActionPerson.Id
                                                    End If
                                                Case "updatedon"
                                                    ' Unlike the other updatedon cases, this one has no
                                                    ' 1753 floor, so a default payroll date is written
                                                    ' out as well.
                                                    If IsDate(oResourceAPI.Payroll.UpdatedBy.ActionDate) Then
                                                        pSubEl.InnerText = oResourceAPI.Payroll.UpdatedBy.ActionDate.ToShortDateString
                                                    End If
                                                Case "annualtargethours"
                                                    ' Numeric payroll values are always written, through
                                                    ' ToString or CStr, so zero appears as 0 rather than
                                                    ' leaving the template text.
                                                    pSubEl.InnerText = oResourceAPI.Payroll.AnnualTargetHours.ToString
                                                Case "annualvacationhours"
                                                    pSubEl.InnerText = oResourceAPI.Payroll.AnnualVacationHours.ToString
                                                Case "certificationcycle"
                                                    ' resourceNodes is taken from each element's own
                                                    ' children, which may be an empty list.
                                                    resourceNodes = pSubEl.ChildNodes
                                                    COMUtility.AssignIdentityFieldValues(resourceNodes, oResourceAPI.Payroll.CertificationCycle, False)
                                                Case "certificationhours"
                                                    pSubEl.InnerText = oResourceAPI.Payroll.CertificationHours.ToString
                                                Case "earliesttimeentry"
                                                    pSubEl.InnerText = CStr(oResourceAPI.Payroll.EarliestTimeEntry)
                                                Case "firstpayroll"
                                                    pSubEl.InnerText = CStr(oResourceAPI.Payroll.FirstPayroll)
                                                Case "hoursperday"
                                                    pSubEl.InnerText = oResourceAPI.Payroll.HoursPerDay.ToString
                                                Case "lieucarryover"
                                                    pSubEl.InnerText = oResourceAPI.Payroll.LieuCarryOver.ToString
                                                Case "payrollcycle"
                                                    resourceNodes = pSubEl.ChildNodes
                                                    COMUtility.AssignIdentityFieldValues(resourceNodes, oResourceAPI.Payroll.PayrollCycle, False)
                                                Case "payrolllagdays"
                                                    pSubEl.InnerText = oResourceAPI.Payroll.PayrollLagDays.ToString
                                                Case "resourceid"
                                                    pSubEl.InnerText = oResourceAPI.Payroll.ResourceId
                                                Case "vacationcarryover"
                                                    pSubEl.InnerText = oResourceAPI.Payroll.VacationCarryOver.ToString
                                                Case "nonworkingday"
                                                    pSubEl.InnerText = oResourceAPI.Payroll.NonWorkingDay
                                                Case "conversiontoday"
                                                    pSubEl.InnerText = oResourceAPI.Payroll.ConversionToDay.ToString
                                            End Select
                                        Next
                                    End If
                                Case "resourcerates"
                                    'get the sub-node for editing 
                                    Dim subNode As XmlNode = xmlThisDoc.SelectSingleNode("//resourcerates")
                                    ' Rates are rebuilt from scratch: the element is cleared, then
                                    ' one rate element is appended for each entry in array order.
                                    ' For example, two stored rates give resourcerates two rate
                                    ' children, the first built from index 0.
                                    subNode.RemoveAll() 'cleaning node data to avoid duplicates
                                    Dim resourceRates As ApiResourceRate() = oResourceAPI.ApiResourceRates
                                    Dim thisResourceRate As ApiResourceRate
                                    Dim resourceRateElement As XmlElement
                                    ' An empty rate array leaves resourcerates with no children at
                                    ' all.
                                    If oResourceAPI.ApiResourceRates.Length > 0 Then
                                        For i As Integer = 0 To oResourceAPI.ApiResourceRates.Length - 1
                                            resourceRateElement = xmlThisDoc.CreateElement("rate")
                                            thisResourceRate = resourceRates(i)
                                            ' Only the inner markup of each rate's ToXMLNode is
                                            ' copied, so the wrapper is always named rate whatever
                                            ' root name ToXMLNode uses, and the attributes of that
                                            ' root are not carried over.
                                            resourceRateElement.InnerXml = thisResourceRate.ToXMLNode.InnerXml
                                            subNode.AppendChild(resourceRateElement)
                                        Next
                                    End If
                            End Select
                        Next
                        'Return the selected resource Api as XML string
                        xml = xmlThisDoc.InnerXml
                    End If
                Else
                    ' A nonzero GetById result is recorded as an error under that same code, and
                    ' the caller receives the original argument.
                    ocpEx.SetError(lErr, "GetByXML: Error retrieving resource data, check logs for details.", True, "")
                End If
            End If
        Catch ex As Exception
            ' Any exception from loading the template, parsing UDF data or filling nodes is copied
            ' onto the local exception object instead of propagating. Callers therefore get the
            ' original sXML back and must look at mCPEx to learn what went wrong.
            ocpEx.CopyError(ex, True)
        Finally
            ' This runs on every path: the local record is merged into mCPEx and the logs are
            ' written before the clone is disposed.
            mCPEx.CopyError(ocpEx, False)
            mCPEx.WriteLogs(False)
            ocpEx.Dispose()

            'release object
            xmlThisDoc = Nothing
            subAddress = Nothing
            oResourceAPI = Nothing
        End Try
        ' Returns the filled document's InnerXml when the fill loop ran, and the caller's original
        ' sXML otherwise.
        Return xml
    End Function

#End Region

End Class
