' Converts between engagement data and the XML element trees used when engagements are merged or
' updated. setElement turns an incoming XML item into attributes on a target element. SetXMLNode
' adds a child element only when it is missing. TransXmlForSplitBillingRule combines the stored
' split-billing rule with pending rules and gives the stored rule the remaining percentage. Two
' converters map numeric or textual switch values to CPMetadataCheck and CPObjectAction.
' GetBillingRateNodes writes one element per billing rate into the engagementbillingrates node.
' Each method clones mCPEx into a temporary exception and copies it back in Finally, so errors and
' logs reach the shared object even when the method exits early.
Option Explicit On
Imports System.Xml
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports System.Xml.Linq
Imports Csla
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.BusinessServices
Imports Albezo.Base.UIBase
Imports Albezo.Base.UIBase.CPEnumerations
Imports ADODB


Partial Public Class ApiEngagement
    Inherits APIEntityBase
    Implements Albezo.Base.BusinessBase.IEngagementBase
#Region "Declarations"
#End Region

#Region "Methods"

#Region "set element node"
    ''' <summary>
    ''' Reads identity-like children of xmlNodeItem (id, name, first/last name, user-defined id)
    ''' and, if they describe a usable reference, writes them as attributes on oNode together with
    ''' sFieldIndex and optional sIndex. It also checks that every "engagement" item seen during an
    ''' update carries the same engagement id, using the shared field _Sub_EngId.
    ''' </summary>
    Private Sub setElement(ByRef oNode As XElement, ByVal xmlNodeItem As XElement, ByVal sFieldIndex As String, ByVal sTagName As String, Optional ByVal sIndex As String = "")
        ' Errors are collected on this clone and merged into mCPEx in Finally. An error raised
        ' here therefore survives the early Exit Sub further down.
        Dim oTempCPE As ApiException = mCPEx.Clone()
        Dim sId As String = String.Empty
        Dim sName As String = String.Empty
        Dim sFirstName As String = String.Empty
        Dim sLastName As String = String.Empty
        Dim sUDFID As String = String.Empty
        Dim bRef As Boolean
        Dim iRefId As Integer
        Try

            If xmlNodeItem.Element("id") IsNot Nothing Then
                sId = Trim(xmlNodeItem.Element("id").Value)
            End If
            If xmlNodeItem.Element("name") IsNot Nothing Then
                sName = Trim(xmlNodeItem.Element("name").Value)
            End If
            If xmlNodeItem.Element("firstname") IsNot Nothing Then
                sFirstName = Trim(xmlNodeItem.Element("firstname").Value)
            End If
            If xmlNodeItem.Element("lastname") IsNot Nothing Then
                sLastName = Trim(xmlNodeItem.Element("lastname").Value)
            End If
            If xmlNodeItem.Element("userdefinedid") IsNot Nothing Then
                sUDFID = Trim(xmlNodeItem.Element("userdefinedid").Value)
            End If
            ' When both are present, email1 overwrites userdefinedid, so the email becomes the
            ' value written to the userdefinedid attribute.
            If xmlNodeItem.Element("email1") IsNot Nothing Then
                sUDFID = Trim(xmlNodeItem.Element("email1").Value)
            End If
            ' For these description and name nodes, the identifying text is the node's own value
            ' rather than a child element. For example, <timezonename>Pacific</timezonename> gives
            ' sName "Pacific".
            If Not xmlNodeItem Is Nothing AndAlso xmlNodeItem.Name.ToString = "drgldescription" _
                OrElse xmlNodeItem.Name.ToString = "crgldescription" OrElse xmlNodeItem.Name.ToString = "revmethdescription" _
                OrElse xmlNodeItem.Name.ToString = "requestbillingtypedescription" OrElse xmlNodeItem.Name.ToString = "requesttypedescription" _
                OrElse xmlNodeItem.Name.ToString = "requesttypename" OrElse xmlNodeItem.Name.ToString = "timezonename" Then
                sName = Trim(xmlNodeItem.Value)
            End If
            ' With no tag name given, the item's own element name is used. Both the reference test
            ' below and the tagname attribute depend on this value.
            If sTagName = "" Then
                sTagName = xmlNodeItem.Name.ToString
            End If
            If sId.Length > 0 Then
                ' The first engagement id seen is stored in _Sub_EngId. When _Action is Update,
                ' any later engagement item with a different id raises -846. Other actions accept
                ' the mismatch.
                If xmlNodeItem.Name.ToString = "engagement" Then
                    If _Sub_EngId = "" Then  ' this is the column values from the JOIN in sub engagement parent engagementid
                        _Sub_EngId = sId
                    Else
                        If (_Action = CPObjectAction.Update) And (_Sub_EngId <> sId) Then
                            oTempCPE.SetError(-846, "The sub-object engagement ids should match.", True, "")
                        End If
                    End If
                End If
                ' This is a substring match, so names such as "customerx" or
                ' "billtoworklocationgroup" also qualify. The "worklocationgroup" test already
                ' covers both longer group names listed with it. IndexOf here is case-sensitive.
                If (sTagName.IndexOf("customer") <> -1) _
                    Or (sTagName.IndexOf("billingoffice") <> -1) _
                    Or (sTagName.IndexOf("billtoworklocationgroup") <> -1) _
                    Or (sTagName.IndexOf("worklocationgroup") <> -1) _
                    Or (sTagName.IndexOf("workcodecategory") <> -1) _
                    Or (sTagName.IndexOf("defaultworklocationgroup") <> -1) _
                    Or (sTagName.IndexOf("defaultworkcodecategory") <> -1) _
                    Then


                    ' An invalid id is reported as -13 with the tag name in the message. The item
                    ' is still marked as a reference, so its attributes are written anyway.
                    If Not COMUtility.IsValidId(sId, False) Then
                        oTempCPE.SetError(-13, "[" & sTagName & ".Id]", True, "")
                    End If
                    bRef = True
                    iRefId = 1
                Else
                    ' An item that has an id but is not one of the listed reference kinds
                    ' (including "engagement" itself) produces no attributes at all. The Finally
                    ' block still runs.
                    Exit Sub
                End If
            End If
            ' Attributes are written when there is a name, a user-defined id, both first and last
            ' name, or a reference id. Example: <customer><id>12</id></customer> with an empty tag
            ' name gives tagname "customer", id "12", refid 1. A lone <firstname> with no last
            ' name writes nothing.
            If sName.Length > 0 Or sUDFID.Length > 0 Or ((sFirstName.Length > 0) And (sLastName.Length > 0)) Or bRef Then
                oNode.SetAttributeValue("tagname", sTagName)
                oNode.SetAttributeValue("id", sId)
                oNode.SetAttributeValue("name", sName)
                oNode.SetAttributeValue("firstname", sFirstName)
                oNode.SetAttributeValue("lastname", sLastName)
                oNode.SetAttributeValue("userdefinedid", sUDFID)
                oNode.SetAttributeValue("fieldindex", sFieldIndex)
                ' refid is 1 only for the listed reference kinds. It stays 0 for items accepted by
                ' name or user-defined id alone.
                oNode.SetAttributeValue("refid", iRefId)
                ' subitemid is added only when the caller passes an index. Otherwise any earlier
                ' subitemid attribute on oNode is left as it was.
                If sIndex.Length > 0 Then
                    oNode.SetAttributeValue("subitemid", sIndex)
                End If
            End If
        Catch ex As Exception
            oTempCPE.CopyError(ex, True)
        Finally
            ' The clone's errors are copied back and logs are written even after Exit Sub or an
            ' exception, and then the clone is disposed.
            mCPEx.CopyError(oTempCPE, False)
            mCPEx.WriteLogs(False)
            oTempCPE.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Ensures oTempNode has a child named sNodeName, creating it when absent.
    ''' </summary>
    Private Sub SetXMLNode(ByRef oTempNode As XElement, ByVal sNodeName As String, Optional ByVal sNodeValue As String = "")
        Dim oTempCPE As ApiException = mCPEx.Clone()
        Try
            ' An existing child is left untouched, even when its value differs from sNodeValue, so
            ' this never overwrites data.
            If oTempNode.Element(sNodeName) Is Nothing Then
                Dim otmpNode As XElement = New XElement(sNodeName)
                ' An empty sNodeValue produces an empty element such as <name />, not one holding
                ' an empty string value.
                If sNodeValue <> "" Then
                    otmpNode.Value = sNodeValue
                End If

                oTempNode.Add(otmpNode)
            End If
        Catch ex As Exception
            oTempCPE.CopyError(ex, True)
        Finally
            mCPEx.CopyError(oTempCPE, False)
            mCPEx.WriteLogs(False)
            oTempCPE.Dispose()
        End Try
    End Sub

#End Region


#Region "Splitting Billing for sub-engagements"
    ''' <summary>
    ''' get the splitting billing rules associated with the given engagement id from the database
    ''' </summary>
    ''' <param name="sEngagementId">Engagement id of the target engagement</param>
    ''' <returns>returns string in following format
    ''' value could be "CPOBJECTNOTEXIST", database values or transformed xml.
    ''' <ROOT>
    ''' <engsplitbillingrule>
    ''' <engagementid></engagementid>
    ''' <splitengagementid></splitengagementid>
    ''' <percentage></percentage>
    ''' </engsplitbillingrule>
    ''' </ROOT></returns>
    Private Function TransXmlForSplitBillingRule(ByVal sEngagementId As String) As String
        ' Returns the pending split-billing rules XML, extended with the engagement's stored rule
        ' when that rule must be kept. Errors are reported through mCPEx, not through the return
        ' value.
        Dim xmlHelper As New SplitRuleHelper()
        Dim sMyName As New StackFrame
        Dim oTempCPE As ApiException = mCPEx.Clone()
        Dim iRet As Integer = -9
        Dim sRuleXmlString As String = String.Empty
        Dim sReturnXml As String = String.Empty
        Dim dNewPercentage As Decimal = 0
        Dim xRet As XElement
        Dim xNewRules As XElement = Nothing
        xmlHelper.SplitEngagementId = String.Empty
        Try
            ' The pending rules are the default result. They are returned unchanged whenever the
            ' stored rule is not merged.
            sRuleXmlString = _engSplitBillingRule._sXmlEngSplitBillingRules
            ' This is the share left for the stored rule. Example: pending rules totalling 70
            ' leave 30, and pending rules totalling 100 leave 0.
            dNewPercentage = 100 - _NewSplitBillingPercentageTotal
            sReturnXml = _engSplitBillingRule.GetByMainEngagementId(sEngagementId)
            If sReturnXml <> "" Then
                xRet = XElement.Parse(sReturnXml)
                ' The merge only applies when exactly one stored rule exists. With zero or several
                ' stored rules, the pending XML is returned as is.
                If Not xRet.Elements("engsplitbillingrule") Is Nothing AndAlso xRet.Elements("engsplitbillingrule").Count = 1 Then
                    Dim xItem = xRet.Element("engsplitbillingrule")
                    If Not xItem.Element("splitengagementid") Is Nothing Then
                        ' The stored rule's split engagement id is placed on the helper, where
                        ' GetBySplitId can compare pending entries against it.
                        xmlHelper.SplitEngagementId = COMUtility.ValidatedId(xItem.Element("splitengagementid").Value.Trim(), False, False)
                    End If

                    If Not _engSplitBillingRule._sXmlEngSplitBillingRules = "" Then
                        xNewRules = XElement.Parse(_engSplitBillingRule._sXmlEngSplitBillingRules)
                    End If

                    ' FirstOrDefault returns Nothing only when no pending splitengagementid
                    ' satisfies GetBySplitId. Only then is the stored rule appended. Pending rules
                    ' must also exist and contain a splitengagementid.
                    If Not xNewRules Is Nothing AndAlso Not xNewRules.Element("engsplitbillingrule") Is Nothing AndAlso Not xNewRules.Element("engsplitbillingrule").Element("splitengagementid") Is Nothing _
                        AndAlso (xNewRules.Elements("engsplitbillingrule").Elements("splitengagementid").FirstOrDefault(AddressOf xmlHelper.GetBySplitId) Is Nothing) Then
                        If Not xItem.Element("percentage") Is Nothing Then
                            ' A remainder below 1 (for example 100 - 99.5 = 0.5) returns an empty
                            ' string with error -849. The Finally block still copies that error
                            ' into mCPEx before returning.
                            If dNewPercentage < 1 Then
                                sRuleXmlString = String.Empty

                                iRet = -849
                                oTempCPE.SetError(iRet, "", False, "")
                                Return sRuleXmlString
                            End If
                            ' The stored rule takes the remaining percentage and is added to the
                            ' pending set. Example: pending 70 gives an appended rule with
                            ' percentage 30.
                            xItem.Element("percentage").Value = dNewPercentage
                            xNewRules.Add(xItem)
                            sRuleXmlString = xNewRules.ToString
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' On a parse or other failure, the exception is recorded and whatever sRuleXmlString
            ' held at that moment is returned.
            oTempCPE.CopyError(ex, False)
            iRet = oTempCPE.Number
        Finally
            mCPEx.CopyError(oTempCPE, False)
            mCPEx.WriteLogs(False)
            oTempCPE.Dispose()
        End Try

        Return sRuleXmlString
    End Function
#End Region

#Region "Bypass metadata check"
    ''' <summary>
    ''' Maps a switch value to CPMetadataCheck. Unrecognised input silently becomes the default
    ''' member and never raises an error.
    ''' </summary>
    Private Function BypassMetadataCheckConvert(ByVal oSwitchSetting As Object, ByVal bisInputNumeric As Boolean) As CPMetadataCheck
        ' In numeric form, only "1" and "2" are meaningful. Any other value, including "0" or "3",
        ' falls to default.
        If bisInputNumeric Then   '=====14.1 CSBU this is for backward compatible======
            Select Case CStr(oSwitchSetting)
                Case "1"
                    Return CPMetadataCheck.Validate_followingMetaDataCheck
                Case "2"
                    Return CPMetadataCheck.bypass_All_other_MetadataCheck
                Case Else
                    Return CPMetadataCheck.default
            End Select
        Else
            ' In text form, the value is matched against the enum member names without regard to
            ' case. For example, "BYPASS_ALL_OTHER_METADATACHECK" selects the bypass member.
            Select Case oSwitchSetting.ToString.ToLower
                Case CPMetadataCheck.Validate_followingMetaDataCheck.ToString.ToLower
                    Return CPMetadataCheck.Validate_followingMetaDataCheck
                Case CPMetadataCheck.bypass_All_other_MetadataCheck.ToString.ToLower
                    Return CPMetadataCheck.bypass_All_other_MetadataCheck
                Case Else
                    Return CPMetadataCheck.default
            End Select
        End If
    End Function

#End Region

    ''' <summary>
    ''' Maps a switch value to CPObjectAction, accepting either the numeric codes 1, 2, 3 and 9 or
    ''' the member names in any case.
    ''' </summary>
    Private Function ConvertAction(ByVal oSwitchSetting As Object, ByVal bisInputNumeric As Boolean) As CPObjectAction

        Dim sMyName As New StackFrame

        Dim oTempCPE As ApiException = mCPEx.Clone()
        oTempCPE.SetSource(sMyName)
        sMyName = Nothing

        If bisInputNumeric Then   '=====14.1 CSBU this is for backward compatible======
            Select Case CStr(oSwitchSetting)
                Case "1"
                    Return CPObjectAction.Add
                Case "2"
                    Return CPObjectAction.Update
                Case "3"
                    Return CPObjectAction.Remove
                Case "9"
                    Return CPObjectAction.NoAction
                Case Else
                    ' For unmatched input, the function sets error -842 and then reaches End
                    ' Function without a Return. It therefore yields the default value of
                    ' CPObjectAction.
                    oTempCPE.SetError(-842, "", True, "")
            End Select
        Else
            ' The text branch compares lower-cased member names. For example, "Update" and
            ' "UPDATE" both return Update.
            Select Case oSwitchSetting.ToString.ToLower
                Case CPObjectAction.Add.ToString.ToLower
                    Return CPObjectAction.Add
                Case CPObjectAction.Update.ToString.ToLower
                    Return CPObjectAction.Update
                Case CPObjectAction.Remove.ToString.ToLower
                    Return CPObjectAction.Remove
                Case CPObjectAction.NoAction.ToString.ToLower
                    Return CPObjectAction.NoAction
                Case Else
                    oTempCPE.SetError(-842, "", True, "")
            End Select
        End If

    End Function
#Region "merge engagement xml"
    ''' <summary>
    ''' Appends one engagementbillingrate element per billing rate of oEngagement to the
    ''' engagement/engagementbillingrates node of xmlDoc. The element is filled from the rate itself
    ''' and from engagement-level settings.
    ''' </summary>
    Private Sub GetBillingRateNodes(ByVal xmlDoc As XElement, ByRef oEngagement As ApiEngagement)
        Dim sMyName As New StackFrame
        Dim oTempCPE As ApiException = mCPEx.Clone()
        oTempCPE.SetSource(sMyName)
        sMyName = Nothing
        Dim i As Integer
        Dim oEngagementNode As XElement
        Dim oChildNode As XElement
        Dim oBillingRateNode As XElement
        Dim sId As String = String.Empty
        Dim sName As String = String.Empty
        Dim sAltName As String = String.Empty

        Try
            oTempCPE.SetLogs(CPLogLevelType.Information, "Load billing rate collection.", "[GetBillingRateNodes]")
            ' xmlDoc must already contain engagement/engagementbillingrates. If it does not and
            ' rates exist, the Add at the end of the loop throws, and the catch reports -843.
            oBillingRateNode = xmlDoc.Element("engagement").Element("engagementbillingrates")

            Dim oBillingRates As New List(Of ApiEngBillingRate)


            ' When the collection is empty or Nothing, nothing is added and the target node is
            ' left as it was.
            oBillingRates = oEngagement.EngBillingRates()
            If oBillingRates IsNot Nothing AndAlso oBillingRates.Count > 0 Then
                For Each engBillingRate As ApiEngBillingRate In oBillingRates
                    ' The children are created in a fixed order, and every element starts with
                    ' billingrateindex, the current loop counter.
                    oEngagementNode = New XElement("engagementbillingrate")
                    oChildNode = New XElement("billingrateindex")
                    '10.0 temp solution, new COM, index start from 0
                    'If there is the wrong index number, we can get the error: 
                    '<ERROR><MSG>CPWarning:Metahandle AlbezoMetaUtility_GetOID returned no Object</MSG>
                    'from Albezo.Base.APIEngine.ProcessRateAddOrUpdate.
                    'As fix we always set current rateindex. It make the old delete by index not applicable.
                    oChildNode.Value = i
                    oEngagementNode.Add(oChildNode)
                    oChildNode = Nothing

                    ' bypassmetadatacheck is always written empty, so each rate carries no
                    ' explicit metadata-check setting.
                    oChildNode = New XElement("bypassmetadatacheck")
                    oChildNode.Value = String.Empty
                    oEngagementNode.Add(oChildNode)
                    oChildNode = Nothing

                    ' Every rate repeats the owning engagement's identity (id, name, alternate
                    ' name).
                    oChildNode = COMUtility.CreateElementsForIdentityField("engagement", oEngagement.EngagementId, oEngagement.Name, oEngagement.AlternateName)
                    oEngagementNode.Add(oChildNode)
                    oChildNode = Nothing
                    oChildNode = New XElement("rateid")
                    oChildNode.Value = COMUtility.ValidatedId(engBillingRate.RateId, False, False)
                    oEngagementNode.Add(oChildNode)
                    oChildNode = Nothing
                    'Billing Currency
                    oChildNode = COMUtility.CreateElementsForIdentityField("billingcurrency", engBillingRate.BillingCurrency, String.Empty, "")
                    oEngagementNode.Add(oChildNode)
                    oChildNode = Nothing
                    ' Optional related objects are tested through DBNull2Nothing. When one is
                    ' absent, its identity elements are still created, but with empty id, name and
                    ' alternate name.
                    If COMUtility.DBNull2Nothing(engBillingRate.BillingOffice) IsNot Nothing Then
                        sId = engBillingRate.BillingOffice.Id.ToString()
                        sName = engBillingRate.BillingOffice.Name.ToString()
                        sAltName = engBillingRate.BillingOffice.AlternateName.ToString()
                    Else
                        sId = String.Empty
                        sName = String.Empty
                        sAltName = String.Empty
                    End If
                    oChildNode = COMUtility.CreateElementsForIdentityField("billingoffice", sId, sName, sAltName)
                    oEngagementNode.Add(oChildNode)
                    oChildNode = Nothing

                    oChildNode = New XElement("billingofficerateid")
                    oChildNode.Value = COMUtility.ValidatedId(engBillingRate.BillingOfficeRateId, False, False)
                    oEngagementNode.Add(oChildNode)
                    oChildNode = Nothing
                    If COMUtility.DBNull2Nothing(engBillingRate.BillingRole) IsNot Nothing Then
                        sId = engBillingRate.BillingRole.Id.ToString()
                        sName = engBillingRate.BillingRole.Name.ToString()
                        sAltName = engBillingRate.BillingRole.AlternateName.ToString()
                    Else
                        sId = String.Empty
                        sName = String.Empty
                        sAltName = String.Empty
                    End If
                    oChildNode = COMUtility.CreateElementsForIdentityField("billingrole", sId, sName, sAltName)
                    oEngagementNode.Add(oChildNode)
                    oChildNode = Nothing
                    ' Cost center, default billing role, auto-update flags, expense minimum and
                    ' the overtime settings come from the engagement. They are copied identically
                    ' into every rate element.
                    If COMUtility.DBNull2Nothing(oEngagement.CostCenter) IsNot Nothing Then
                        sId = oEngagement.CostCenter.Id.ToString()
                        sName = oEngagement.CostCenter.Name.ToString()
                        sAltName = oEngagement.CostCenter.AlternateName.ToString()
                    Else
                        sId = String.Empty
                        sName = String.Empty
                        sAltName = String.Empty
                    End If
                    oChildNode = COMUtility.CreateElementsForIdentityField("costcenter", sId, sName, sAltName)
                    oEngagementNode.Add(oChildNode)
                    oChildNode = Nothing

                    oChildNode = COMUtility.CreateElementsForIdentityField("costcurrency", engBillingRate.CostCurrency, String.Empty, "")
                    oEngagementNode.Add(oChildNode)
                    oChildNode = Nothing

                    oChildNode = New XElement("costrate")
                    oChildNode.Value = engBillingRate.CostRate.ToString()
                    oEngagementNode.Add(oChildNode)
                    oChildNode = Nothing


                    oChildNode = New XElement("createdbyid")
                    ' When creator data is present, the creator's person id is validated and
                    ' written. Otherwise createdbyid is written empty.
                    If COMUtility.DBNull2Nothing(engBillingRate.CreatedBy) IsNot Nothing Then
                        oChildNode.Value = COMUtility.ValidatedId(engBillingRate.CreatedBy.ActionPerson.Id.ToString(), False, False)
                    Else
                        oChildNode.Value = ""
                    End If
                    oEngagementNode.Add(oChildNode)
                    oChildNode = Nothing
                    If COMUtility.DBNull2Nothing(oEngagement.DefaultBillingRole) IsNot Nothing Then
                        sId = oEngagement.DefaultBillingRole.Id.ToString()
                        sName = oEngagement.DefaultBillingRole.Name.ToString()
                        sAltName = oEngagement.DefaultBillingRole.AlternateName.ToString()
                    Else
                        sId = String.Empty
                        sName = String.Empty
                        sAltName = String.Empty
                    End If
                    oChildNode = COMUtility.CreateElementsForIdentityField("defaultbillingrole", sId, sName, sAltName)
                    oEngagementNode.Add(oChildNode)
                    oChildNode = Nothing


                    oChildNode = New XElement("discountpercentage")
                    oChildNode.Value = engBillingRate.DiscountPercentage.ToString
                    oEngagementNode.Add(oChildNode)
                    oChildNode = Nothing

                    oChildNode = New XElement("enableautoupdatecost")
                    ' CStr writes booleans as "True" or "False".
                    oChildNode.Value = CStr(oEngagement.EnableAutoUpdateCost)
                    oEngagementNode.Add(oChildNode)
                    oChildNode = Nothing

                    oChildNode = New XElement("enableautoupdaterate")
                    oChildNode.Value = CStr(oEngagement.EnableAutoUpdateRate)
                    oEngagementNode.Add(oChildNode)
                    oChildNode = Nothing

                    oChildNode = New XElement("expenseminimum")
                    oChildNode.Value = oEngagement.ExpenseMinimum.ToString
                    oEngagementNode.Add(oChildNode)
                    oChildNode = Nothing

                    oChildNode = New XElement("negotiatedrate")
                    oChildNode.Value = engBillingRate.NegotiatedRate.ToString
                    oEngagementNode.Add(oChildNode)
                    oChildNode = Nothing

                    oChildNode = New XElement("otcostrate")
                    oChildNode.Value = engBillingRate.OTCostRate.ToString()
                    oEngagementNode.Add(oChildNode)
                    oChildNode = Nothing

                    oChildNode = New XElement("overtime")
                    oChildNode.Value = CStr(oEngagement.Overtime)
                    oEngagementNode.Add(oChildNode)
                    oChildNode = Nothing

                    oChildNode = New XElement("overtimepercentage")
                    oChildNode.Value = oEngagement.OvertimePercentage.ToString()
                    oEngagementNode.Add(oChildNode)
                    oChildNode = Nothing

                    oChildNode = New XElement("requestonly")
                    oChildNode.Value = CStr(engBillingRate.RequestOnly)
                    oEngagementNode.Add(oChildNode)
                    oChildNode = Nothing

                    If COMUtility.DBNull2Nothing(engBillingRate.Resource) IsNot Nothing Then
                        sId = engBillingRate.Resource.Id.ToString()
                        sName = engBillingRate.Resource.Name.ToString()
                        sAltName = engBillingRate.Resource.AlternateName.ToString()
                    Else
                        sId = String.Empty
                        sName = String.Empty
                        sAltName = String.Empty
                    End If
                    oChildNode = COMUtility.CreateElementsForIdentityField("resource", sId, sName, sAltName)
                    oEngagementNode.Add(oChildNode)
                    oChildNode = Nothing


                    oChildNode = New XElement("standardrate")
                    oChildNode.Value = engBillingRate.StandardRate.ToString()
                    oEngagementNode.Add(oChildNode)
                    oChildNode = Nothing

                    oChildNode = New XElement("updatedbyid")
                    If COMUtility.DBNull2Nothing(engBillingRate.UpdatedBy) IsNot Nothing Then
                        oChildNode.Value = COMUtility.ValidatedId(engBillingRate.UpdatedBy.ActionPerson.Id.ToString(), False, False)
                    Else
                        oChildNode.Value = ""
                    End If
                    oEngagementNode.Add(oChildNode)
                    oChildNode = Nothing

                    oChildNode = New XElement("updateenginforequired")
                    ' updateenginforequired is always written as "False" for every rate.
                    oChildNode.Value = CStr(False)
                    oEngagementNode.Add(oChildNode)
                    oChildNode = Nothing

                    oChildNode = New XElement("action")
                    ' Every rate is marked with the NoAction member of CPObjectAction, which is
                    ' converted to the element's text value.
                    oChildNode.Value = CPObjectAction.NoAction
                    oEngagementNode.Add(oChildNode)
                    oChildNode = Nothing


                    oBillingRateNode.Add(oEngagementNode)
                    ' The counter starts at 0 and rises by one per rate. Three rates therefore get
                    ' indexes 0, 1 and 2, in the order of the collection.
                    i += 1
                Next

            End If
        Catch exn As Exception
            ' -843 is set directly on mCPEx, while the exception details go to the clone and are
            ' merged in Finally. Rate elements added before the failure remain in xmlDoc.
            mCPEx.SetError(-843, "[Engagement Billing Rates]", True, "")
            oTempCPE.CopyError(exn, True)
        Finally
            ' Errors from the clone are merged into mCPEx, and the clone writes its own logs,
            ' including the information entry recorded at the start.
            mCPEx.CopyError(oTempCPE, False)
            oTempCPE.WriteLogs(False)
            oTempCPE = Nothing
        End Try

    End Sub

#End Region

#End Region

End Class
