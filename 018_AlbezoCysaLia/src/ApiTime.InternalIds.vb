' Resolves the names and user-defined ids that a time-entry XML request gives for its related
' entities (resource, task, work location group, work location, work code category, work code and
' three time codes) into internal ids, then copies the resolved values into the business time
' object. SetPropertiesByXML drives the flow: GetInternalIds packs one <r> element per entity with
' setElement and sends them to the API_GetIdsForTime stored procedure; xmlNodeToEntity maps the
' rest of the XML; SetInternalIds then writes the returned ids onto the entity properties.
' PopulateTimeEntity later turns those string properties into Guid and IdentityField values on
' _oTime. Each method records errors on a clone of mCPEx and merges it back into mCPEx in its
' Finally block, then writes the logs.
Option Strict On
Option Explicit On

Imports Albezo.BusinessServices
Imports System.Data
Imports System.Xml
Imports COMUtility = Albezo.CysaLia.COMUtility
Imports Albezo.BusinessServices.Timesheet
Imports System.Xml.Linq
Imports System.Collections.Generic
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices
Imports System.Collections
Imports Albezo.Base.BusinessBase
Imports Albezo.CommonServices.BO
Imports Albezo.CommonServices.BO.DataTypes

Imports System.Runtime.InteropServices
Imports System.Diagnostics
Imports Albezo.Base.UIBase

Partial Public Class ApiTime
       Inherits APIEntityBase
       Implements ITimeBase

#Region " Class Scope variables"


       '************************************************************************
       '** This Methods get the IDs based on the names and user defined id   ***
       '** These are being used to populate the internal is of the entity    ***
       '** Xpaths: /resource /task /workcodecategory                         ***
       '************************************************************************
       Private Function GetInternalIds(ByVal sXML As String) As DataSet
           ' A new StackFrame captures the current method so that SetSource can tag errors raised
           ' here with it; the reference is released straight after.
           Dim sMethodName As New StackFrame()
           ' Errors are gathered on a private clone and merged into the shared mCPEx only in
           ' Finally, so one failing lookup does not hide errors that other methods have already
           ' recorded.
           Dim oMyException As ApiException = mCPEx.Clone
           Dim xmlInputDocument As XElement
           Dim xmlRoot As XElement
           Dim xmlNodeItem As XElement
           Dim xmlTestNode As XElement
           Dim dsIds As DataSet = Nothing
           Dim oAPILookups As ApiLookup = Nothing
           Dim sNodeName As String = String.Empty
           Dim sFieldName As String = String.Empty

           Try
               oMyException.SetSource(sMethodName)
               sMethodName = Nothing
               ' Every lookup request becomes an <r> child of this root, and the whole root is
               ' sent as one XML string parameter.
               xmlRoot = XElement.Parse("<root></root>")
               ' The input is expected to be a single element whose children are the entity nodes;
               ' a wrapping <root> has already been stripped by SetPropertiesByXML.
               xmlInputDocument = XElement.Parse(COMUtility.CleanXMLString(sXML))
               If Not xmlInputDocument Is Nothing Then
                   ' Resource and task are the only nodes whose lookup tag can carry a key-field
                   ' suffix, taken from additionalinfo/pkfields.
                   xmlNodeItem = xmlInputDocument.Element("resource")

                   If Not xmlNodeItem Is Nothing Then
                       sNodeName = xmlNodeItem.Name.ToString
                       sFieldName = String.Empty

                       ' Each level is null-checked, so a missing additionalinfo or pkfields
                       ' element leaves sFieldName empty and the tag stays plain "resource".
                       If Not xmlInputDocument.Element("additionalinfo") Is Nothing Then
                           If Not xmlInputDocument.Element("additionalinfo").Element("pkfields") Is Nothing Then
                               If Not xmlInputDocument.Element("additionalinfo").Element("pkfields").Element("resource") Is Nothing Then
                                   sFieldName = xmlInputDocument.Element("additionalinfo").Element("pkfields").Element("resource").Value
                               End If
                           End If
                       End If

                       ' Example: a pkfields/resource value of "abc" gives the tag "resource.abc";
                       ' SetInternalIds and setElement split on the dot, so only "resource" is
                       ' used when the result is matched.
                       If sFieldName <> "" Then
                           sNodeName &= "." & sFieldName
                       End If

                       If xmlNodeItem.NodeType = XmlNodeType.Element Then
                           xmlTestNode = New XElement("r")
                           ' Field index 1 marks the resource row; setElement adds attributes only
                           ' when there is something to look up, so an empty <r> means no query is
                           ' needed.
                           setElement(xmlTestNode, xmlNodeItem, "1", sNodeName)
                           If xmlTestNode.HasAttributes = True Then
                               xmlRoot.Add(xmlTestNode)
                           ElseIf (_Action = CPObjectAction.Create And Resource.Id.Length = 0) Then
                               ' On Create, a resource node that produced no lookup row and left
                               ' Resource.Id blank (for example, only a first name, or an invalid
                               ' id) makes the time record default to the calling user.
                               Resource.Id = mCPCon.AlbezoUserId
                           End If
                       End If
                   ElseIf (_Action = CPObjectAction.Create And Resource.Id.Length = 0) Then
                       ' The same default applies when the request has no resource node at all.
                       Resource.Id = mCPCon.AlbezoUserId
                   End If

                   ' The task follows the resource pattern with field index 2, but no default is
                   ' applied when it is missing.
                   xmlNodeItem = xmlInputDocument.Element("task")
                   If Not xmlNodeItem Is Nothing Then
                       sNodeName = xmlNodeItem.Name.ToString
                       sFieldName = String.Empty

                       If Not xmlInputDocument.Element("additionalinfo") Is Nothing Then
                           If Not xmlInputDocument.Element("additionalinfo").Element("pkfields") Is Nothing Then
                               If Not xmlInputDocument.Element("additionalinfo").Element("pkfields").Element("task") Is Nothing Then
                                   sFieldName = xmlInputDocument.Element("additionalinfo").Element("pkfields").Element("task").Value
                               End If
                           End If
                       End If

                       If sFieldName <> "" Then
                           sNodeName &= "." & sFieldName
                       End If
                       If xmlNodeItem.NodeType = XmlNodeType.Element Then
                           xmlTestNode = New XElement("r")
                           setElement(xmlTestNode, xmlNodeItem, "2", sNodeName)
                           If xmlTestNode.HasAttributes = True Then
                               xmlRoot.Add(xmlTestNode)
                           End If
                       End If
                   End If

                   ' The remaining entities use fixed field indexes 3 to 9 and no pkfields suffix,
                   ' so setElement falls back to the element name as the tag.
                   xmlNodeItem = xmlInputDocument.Element("worklocationgroup")
                   If Not xmlNodeItem Is Nothing Then
                       xmlTestNode = New XElement("r")
                       setElement(xmlTestNode, xmlNodeItem, "3", "")
                       If xmlTestNode.HasAttributes = True Then
                           xmlRoot.Add(xmlTestNode)
                       End If
                   End If

                   xmlNodeItem = xmlInputDocument.Element("workcodecategory")
                   If Not xmlNodeItem Is Nothing Then
                       xmlTestNode = New XElement("r")
                       setElement(xmlTestNode, xmlNodeItem, "4", "")
                       If xmlTestNode.HasAttributes = True Then
                           xmlRoot.Add(xmlTestNode)
                       End If
                   End If

                   xmlNodeItem = xmlInputDocument.Element("worklocation")
                   If Not xmlNodeItem Is Nothing Then
                       xmlTestNode = New XElement("r")
                       setElement(xmlTestNode, xmlNodeItem, "5", "")
                       If xmlTestNode.HasAttributes = True Then
                           xmlRoot.Add(xmlTestNode)
                       End If
                   End If

                   xmlNodeItem = xmlInputDocument.Element("workcode")
                   If Not xmlNodeItem Is Nothing Then
                       xmlTestNode = New XElement("r")
                       setElement(xmlTestNode, xmlNodeItem, "6", "")
                       If xmlTestNode.HasAttributes = True Then
                           xmlRoot.Add(xmlTestNode)
                       End If
                   End If

                   xmlNodeItem = xmlInputDocument.Element("timecode1")
                   If Not xmlNodeItem Is Nothing Then
                       xmlTestNode = New XElement("r")
                       setElement(xmlTestNode, xmlNodeItem, "7", "")
                       If xmlTestNode.HasAttributes = True Then
                           xmlRoot.Add(xmlTestNode)
                       End If
                   End If

                   xmlNodeItem = xmlInputDocument.Element("timecode2")
                   If Not xmlNodeItem Is Nothing Then
                       xmlTestNode = New XElement("r")
                       setElement(xmlTestNode, xmlNodeItem, "8", "")
                       If xmlTestNode.HasAttributes = True Then
                           xmlRoot.Add(xmlTestNode)
                       End If
                   End If

                   xmlNodeItem = xmlInputDocument.Element("timecode3")
                   If Not xmlNodeItem Is Nothing Then
                       xmlTestNode = New XElement("r")
                       setElement(xmlTestNode, xmlNodeItem, "9", "")
                       If xmlTestNode.HasAttributes = True Then
                           xmlRoot.Add(xmlTestNode)
                       End If
                   End If

               End If

               ' The database is called only when at least one entity needs resolving; otherwise
               ' dsIds stays Nothing and SetInternalIds does nothing.
               If xmlRoot.HasElements = True Then
                   oAPILookups = New ApiLookup
                   oAPILookups.CPConnection = mCPCon
                   Dim oParams As New ArrayList()
                   oParams.Add(New CPDBParameter("@XMLString", DbType.String, xmlRoot.ToString))
                   ' A blank resource id is sent as the null GUID rather than an empty string, so
                   ' the procedure always receives a GUID-shaped value.
                   If Trim(Resource.Id).Length = 0 Then
                       oParams.Add(New CPDBParameter("@ResourceId", DbType.String, _NULLGUID))
                   Else
                       oParams.Add(New CPDBParameter("@ResourceId", DbType.String, Resource.Id))
                   End If

                   ' The procedure is expected to return rows with "tagname" and "id" columns,
                   ' which SetInternalIds reads.
                   dsIds = oAPILookups.executeDataSet("API_GetIdsForTime", oParams, CommandType.StoredProcedure)
               End If
           Catch ex As Exception
               ' Any exception, including an XML parse failure, is recorded rather than rethrown,
               ' and the method then returns Nothing.
               oMyException.CopyError(ex, True)
           Finally
               mCPEx.CopyError(oMyException, False)
               mCPEx.WriteLogs(False)
               oMyException.Dispose()
               If (Not oAPILookups Is Nothing) Then
                   oAPILookups = Nothing
               End If
           End Try
           Return dsIds
       End Function

       ''' <summary>
       ''' Applies the lookup rows to the entity properties. An id of "multirow" or "norow" becomes
       ''' a warning and leaves the property unchanged; any other value is assigned.
       ''' </summary>
       Private Sub SetInternalIds(ByVal dsIds As DataSet)
           Dim oMyException As ApiException = mCPEx.Clone
           Dim sIds As String = String.Empty
           Dim sTagName As String = String.Empty

           Try
               If Not dsIds Is Nothing Then
                   If dsIds.Tables.Count > 0 Then
                       If dsIds.Tables(0).Rows.Count > 0 Then
                           Dim j As Int16
                           ' The counter is Int16, so a row count above 32767 makes the conversion
                           ' throw, and the Catch records that exception.
                           For j = 0 To CType(dsIds.Tables(0).Rows.Count - 1, Int16)
                               sTagName = dsIds.Tables(0).Rows(j).Item("tagname").ToString.ToLower
                               ' Tags are lowercased and stripped of their pkfields suffix, so
                               ' "Resource.abc" matches the "resource" case.
                               sTagName = sTagName.Split("."c)(0)
                               sIds = dsIds.Tables(0).Rows(j).Item("id").ToString
                               ' These two markers are sentinel values from the procedure, not
                               ' ids; -11 means the name matched several records and -10 means it
                               ' matched none.
                               If sIds = "multirow" Then
                                   oMyException.SetWarnings(-11, "Can't get internal id for [" & sTagName & "] because duplicate name/userdefinedid exists in Albezo")
                               ElseIf sIds = "norow" Then
                                   oMyException.SetWarnings(-10, "Can't get internal id for [" & sTagName & "] because name/userdefinedid doesn't exist in Albezo")
                               Else
                                   Select Case sTagName
                                       Case "resource"
                                           ' A blank resource id is recorded as error -13, yet the
                                           ' blank is still assigned on the next line.
                                           If sIds = "" Then
                                               oMyException.SetError(-13, "[Resource.Id]. Can't get unique internal id for [" & sTagName & "].", True, "")
                                           End If
                                           ' Tags that match no case are ignored without a
                                           ' warning.
                                           Resource.Id = sIds
                                       Case "task"
                                           Me.Task.Id = sIds
                                       Case "timecode1"
                                           TimeCode1.Id = sIds
                                       Case "timecode2"
                                           TimeCode2.Id = sIds
                                       Case "timecode3"
                                           TimeCode3.Id = sIds
                                       Case "worklocationgroup"
                                           WorkLocationGroup.Id = sIds
                                       Case "worklocation"
                                           WorkLocation.Id = sIds
                                       Case "workcodecategory"
                                           WorkCodeCategory.Id = sIds
                                       Case "workcode"
                                           WorkCode.Id = sIds
                                   End Select
                               End If
                           Next
                       End If
                   End If
               End If
           Catch ex As Exception
               oMyException.CopyError(ex, True)
           Finally
               mCPEx.CopyError(oMyException, False)
               mCPEx.WriteLogs(False)
               oMyException.Dispose()
           End Try
       End Sub

       ''' <summary>
       ''' Fills the caller's &lt;r&gt; element (passed ByRef) with lookup attributes for one entity
       ''' node. The caller decides whether to send it by checking HasAttributes afterwards.
       ''' </summary>
       Private Sub setElement(ByRef oNode As XElement, ByVal xmlNodeItem As XElement, ByVal sFieldIndex As String, Optional ByVal sTagName As String = "")
           Dim oMyException As ApiException = mCPEx.Clone
           Dim sId As String = String.Empty
           Dim sName As String = String.Empty
           Dim sFirstName As String = String.Empty
           Dim sLastName As String = String.Empty
           Dim sUserDefinedID As String = String.Empty
           Dim bNoId As Boolean

           Try
               ' Values are trimmed, so an element holding only spaces counts as absent in the
               ' length checks below.
               If Not xmlNodeItem.Element("id") Is Nothing Then sId = Trim(xmlNodeItem.Element("id").Value)
               If Not xmlNodeItem.Element("name") Is Nothing Then sName = Trim(xmlNodeItem.Element("name").Value)
               If Not xmlNodeItem.Element("firstname") Is Nothing Then sFirstName = Trim(xmlNodeItem.Element("firstname").Value)
               If Not xmlNodeItem.Element("lastname") Is Nothing Then sLastName = Trim(xmlNodeItem.Element("lastname").Value)
               If Not xmlNodeItem.Element("userdefinedid") Is Nothing Then sUserDefinedID = Trim(xmlNodeItem.Element("userdefinedid").Value)

               ' An empty tag means the caller gave no pkfields-qualified name; the node's own
               ' name, such as "workcode", is then used.
               If sTagName = "" Then sTagName = xmlNodeItem.Name.ToString
               ' When an id is supplied directly, most entities need no lookup; a valid resource
               ' id is applied at once.
               If sId.Length > 0 Then
                   If sTagName.ToLower.Split("."c)(0) = "resource" Then
                       If COMUtility.IsValidId(sId, False) = True Then
                           Resource.Id = sId
                       Else
                           oMyException.SetError(-13, "[Resource.Id]", True, "")
                       End If
                   End If

                   ' Task, work location group and work code category still go to the procedure
                   ' even when they have an id. IndexOf also matches a suffixed tag such as
                   ' "task.abc".
                   If sTagName.IndexOf("task") <> -1 Or sTagName.IndexOf("worklocationgroup") <> -1 Or sTagName.IndexOf("workcodecategory") <> -1 Then
                       If COMUtility.IsValidId(sId, False) = False Then
                           oMyException.SetError(-13, "[" & sTagName & ".Id]", True, "")
                       End If
                       ' bNoId forces the attributes to be written below even if no name or
                       ' user-defined id was given.
                       bNoId = True
                   Else
                       ' For every other entity, a supplied id ends the method with no attributes,
                       ' so no lookup row is created; the Finally block still runs.
                       Exit Sub
                   End If
               End If

               ' A lookup needs a name, a user-defined id, or both first and last name; a first
               ' name alone, for example, produces nothing.
               If sName.Length > 0 Or sUserDefinedID.Length > 0 Or (sFirstName.Length > 0 And sLastName.Length > 0) Or bNoId = True Then
                   oNode.SetAttributeValue("tagname", sTagName)
                   oNode.SetAttributeValue("id", sId)
                   oNode.SetAttributeValue("name", sName)
                   oNode.SetAttributeValue("firstname", sFirstName)
                   oNode.SetAttributeValue("lastname", sLastName)
                   oNode.SetAttributeValue("userdefinedid", sUserDefinedID)
                   ' The fieldindex (1 to 9) identifies which entity slot the row belongs to.
                   oNode.SetAttributeValue("fieldindex", sFieldIndex)
               End If
           Catch ex As Exception
               oMyException.CopyError(ex, True)
           Finally
               mCPEx.CopyError(oMyException, False)
               mCPEx.WriteLogs(False)
               oMyException.Dispose()
           End Try
       End Sub

       'This functions takes two values. The BypassMetadataCheck option from the XML passed into the Set Properties Call.
       'And whether that value is Numeric or Otherwise
       'returns a AlbeZo.Base.UIBase.CPMetadataCheck.
       'It makes no assumption about the variable types or boundaries of those types

       '          NOTE: Only because the output of this function is restricted to be a CPMetadataCheck,
       '          it is important that this function has a catchall that returns CPMetadataCheck = 0

       Private Function BypassMetadataCheckConvert(ByVal oSwitchSetting As Object, ByVal bisInputNumeric As Boolean) As Albezo.Base.UIBase.CPMetadataCheck
           ' Maps the bypassmetadatacheck value onto the metadata-check enum; anything not
           ' recognised falls back to CPMetadataCheck_None, which means a full check.
           If (bisInputNumeric) Then
               ' The numeric text is compared literally, so "1" bypasses but "01" or "1.0" gives
               ' None.
               Select Case CType(oSwitchSetting, String)
                   'BypassMetadatasetting has to be an "accepted" value, otherwise a full metadatacheck is performed
                   Case "1"
                       Return Albezo.Base.UIBase.CPMetadataCheck.CPMetadataCheck_Bypass
                   Case "2"
                       Return Albezo.Base.UIBase.CPMetadataCheck.CPMetadataCheck_BypassWorkDate
                   Case Else
                       Return Albezo.Base.UIBase.CPMetadataCheck.CPMetadataCheck_None
               End Select
           Else
               ' Text input must equal an enum member name exactly, for example
               ' "CPMetadataCheck_Bypass"; "N" or "FALSE" give None.
               Select Case oSwitchSetting.ToString
                   'BypassMetadatasetting has to be an "accepted" value, otherwise a full metadatacheck is performed
                   Case "CPMetadataCheck_Bypass"
                       Return Albezo.Base.UIBase.CPMetadataCheck.CPMetadataCheck_Bypass
                   Case Albezo.Base.UIBase.CPMetadataCheck.CPMetadataCheck_BypassWorkDate.ToString
                       Return Albezo.Base.UIBase.CPMetadataCheck.CPMetadataCheck_BypassWorkDate
                   Case Else
                       Return Albezo.Base.UIBase.CPMetadataCheck.CPMetadataCheck_None
               End Select
           End If
       End Function

       ''' <summary>
       ''' Copies the resolved string properties onto the business time object _oTime. Each
       ''' non-empty id goes through New Guid, so a badly formed id throws a FormatException, which
       ''' the Catch records.
       ''' </summary>
       Private Sub PopulateTimeEntity()
           Dim oMyException As ApiException = mCPEx.Clone
           Dim sMethodName As New StackFrame()

           Try
               oMyException.SetSource(sMethodName)
               sMethodName = Nothing

               With _oTime
                   .ExternalClient = True
                   ' The UI-layer enum is cast to the business-object enum, so the two must keep
                   ' matching underlying values.
                   .SetMetaDataCheck(CType(BypassMetadataCheck, Albezo.CommonServices.BO.CPMetadataCheck))
                   .PNDUnitType = "H"

                   ' An empty id becomes an IdentityField holding Nothing instead of a Guid, so
                   ' the task is left unset rather than failing the Guid parse.
                   If Me.Task.Id.Length = 0 Then
                       .TaskId = New IdentityField(Of Guid?)(Nothing)
                   Else
                       ' On Modify the name already on the entity is reused; on Create the task
                       ' name is fetched from TimesheetCommand.
                       If _Action = CPObjectAction.Modify Then
                           .TaskId = New IdentityField(Of Guid?)(New Guid(Me.Task.Id), Me.Task.Name)
                       Else
                           .TaskId = New IdentityField(Of Guid?)(New Guid(Me.Task.Id), TimesheetCommand.GetTaskName(New Guid(Me.Task.Id)).OutputField)
                       End If
                   End If
                   ' Resource.Id has no empty check here, so it must already hold a valid GUID,
                   ' set from the request, the lookup or the Create default.
                   .ResourceID = New Guid(Resource.Id)
                   ' The booking user is always the connected user, whatever resource the time is
                   ' for.
                   .BookedByID = New Guid(mCPCon.AlbezoUserId)
                   .TimeId = New Guid(TimeId)
                   .TimeDate = CType(TimeDate.Date, Csla.SmartDate)
                   .PNDHRegularTime = RegularHours
                   .PNDHOverTime = OvertimeHours
                   .StartTime = CType(StartTime, Csla.SmartDate)

                   ' The time codes, work location group, work location, work code category and
                   ' work code all follow the same rule: empty gives a null IdentityField,
                   ' otherwise the string is parsed as a Guid.
                   If TimeCode1.Id.Length = 0 Then
                       .TimeCode1Id = New IdentityField(Of Guid?)(Nothing)
                   Else
                       .TimeCode1Id = New IdentityField(Of Guid?)(New Guid(TimeCode1.Id))
                   End If

                   If TimeCode2.Id.Length = 0 Then
                       .TimeCode2Id = New IdentityField(Of Guid?)(Nothing)
                   Else
                       .TimeCode2Id = New IdentityField(Of Guid?)(New Guid(TimeCode2.Id))
                   End If
                   If TimeCode3.Id.Length = 0 Then
                       .TimeCode3Id = New IdentityField(Of Guid?)(Nothing)
                   Else
                       .TimeCode3Id = New IdentityField(Of Guid?)(New Guid(TimeCode3.Id))
                   End If
                   .FedAudit = FedAudit

                   ' The adjustment parent is assigned only when one is present, so an empty value
                   ' leaves _oTime's existing NegativeTimeParent as it is.
                   If AdjustmentTimeParent <> String.Empty Then
                       .NegativeTimeParent = New Guid(AdjustmentTimeParent)
                   End If

                   .AdjustmentStatus = AdjustmentStatus
                   .NegativeTimeStatus = AdjustmentTimeStatus

                   If WorkLocationGroup.Id.Length = 0 Then
                       .WorkLocationGroupId = New IdentityField(Of Guid?)(Nothing)
                   Else
                       .WorkLocationGroupId = New IdentityField(Of Guid?)(New Guid(WorkLocationGroup.Id))
                   End If
                   If WorkLocation.Id.Length = 0 Then
                       .WorkLocationId = New IdentityField(Of Guid?)(Nothing)
                   Else
                       .WorkLocationId = New IdentityField(Of Guid?)(New Guid(WorkLocation.Id))
                   End If
                   If WorkCodeCategory.Id.Length = 0 Then
                       .WorkcodeCategoryId = New IdentityField(Of Guid?)(Nothing)
                   Else
                       .WorkcodeCategoryId = New IdentityField(Of Guid?)(New Guid(WorkCodeCategory.Id))
                   End If
                   If WorkCode.Id.Length = 0 Then
                       .WorkCodeId = New IdentityField(Of Guid?)(Nothing)
                   Else
                       .WorkCodeId = New IdentityField(Of Guid?)(New Guid(WorkCode.Id))
                   End If
                   .Description = Description
                   .ByPassLagDayCheck = ByPassLagDayCheck

                   ' Comments are copied only for a Modify on a fed-audit record.
                   If _Action = CPObjectAction.Modify And FedAudit = True Then
                       .Comments = Comments
                   End If

               End With
           Catch ex As Exception
               oMyException.CopyError(ex, True)
           Finally
               mCPEx.CopyError(oMyException, False)
               mCPEx.WriteLogs(False)
               oMyException.Dispose()
           End Try
       End Sub

       ''' <summary>
       ''' Loads the entity from a request XML string and returns 0 on success. The internal-id
       ''' lookup is issued before xmlNodeToEntity and applied after it.
       ''' </summary>
       Private Function SetPropertiesByXML(ByVal sXML As String, Optional ByVal bNotInitialize As Boolean = True) As Integer
           Dim oMyException As ApiException = mCPEx.Clone
           Dim sMethodName As New StackFrame()
           Dim xmlInputDocument As XElement
           Dim sTimeId As String = String.Empty
           ' -9 is the result if an exception reaches the Catch before any other code is set; -10
           ' or -7 are kept if they were set before a later exception.
           Dim lHR As Integer = -9
           Dim dsIds As DataSet = Nothing
           Try
               oMyException.SetSource(sMethodName)
               sMethodName = Nothing

               ' Strips the <root> wrapper when one is present, so that the first element parsed
               ' is the entity node itself.
               If sXML.LastIndexOf("/root") > 0 Then
                   sXML = sXML.Replace("<root>", String.Empty)
                   sXML = sXML.Replace("</root>", String.Empty)
               End If

               xmlInputDocument = XElement.Parse(COMUtility.CleanXMLString(sXML))
               ' The lookup is issued on the raw string, which GetInternalIds parses again on its
               ' own.
               dsIds = GetInternalIds(sXML)

               ' initial() runs only when the caller passes False, and it runs after the lookup
               ' query has already executed.
               If bNotInitialize = False Then initial()

               ' Only a Modify needs an existing time record, so only then is the timeid validated
               ' and its existence checked.
               If Not xmlInputDocument Is Nothing AndAlso _Action = CPObjectAction.Modify Then
                   If Not xmlInputDocument.Element("timeid") Is Nothing Then sTimeId = xmlInputDocument.Element("timeid").Value
                   ' An empty timeid in the XML falls back to the TimeId already on the entity.
                   If Trim(sTimeId).Length = 0 Then sTimeId = TimeId
                   If sTimeId.Length > 0 Then
                       ' An invalid id gives -7; a valid id that is not found gives -10, but
                       ' TimeId is still assigned.
                       If COMUtility.IsValidId(sTimeId, False) = True Then
                           ' Exists is called only with a well-formed id, so it is never given a
                           ' malformed one.
                           If Exists(sTimeId) = False Then
                               lHR = -10
                               oMyException.SetError(lHR, "The time record cannot be found.", True, "")
                           End If
                           TimeId = sTimeId
                       Else
                           lHR = -7
                           oMyException.SetError(lHR, "Invalid TimeId.", True, "")
                       End If
                   End If

               End If

               ' The LINQ element is copied into an XmlDocument node through an XmlReader because
               ' xmlNodeToEntity takes a DOM XmlNode.
               xmlNodeToEntity(New XmlDocument().ReadNode(xmlInputDocument.CreateReader), False)

               '================================================================
               ' Character to Specify in the XML String
               ' e.g <ByPassMetaDataCheck>1</ByPassMetaDataCheck>
               ' "0" or "N" or "FALSE" - this will PERFORM A full Metadata check 
               ' - any value that is not the byPass value will result in the full check

               If Not xmlInputDocument.Element("bypassmetadatacheck") Is Nothing Then
                   ' Numeric and text values are converted separately; see
                   ' BypassMetadataCheckConvert for the accepted values.
                   Dim sByPassValue As String = String.Empty
                   Dim bIsInputNumeric As Boolean = True
                   sByPassValue = xmlInputDocument.Element("bypassmetadatacheck").Value

                   If (Not IsNumeric(sByPassValue)) Then
                       bIsInputNumeric = False
                   End If


                   BypassMetadataCheck = BypassMetadataCheckConvert(sByPassValue, bIsInputNumeric)
                   ' The element is removed from the parsed document only after xmlNodeToEntity
                   ' has already read that document.
                   xmlInputDocument.Element("bypassmetadatacheck").Remove()
               Else
                   ' With no element present, the full metadata check is kept.
                   BypassMetadataCheck = Albezo.Base.UIBase.CPMetadataCheck.CPMetadataCheck_None
               End If
               '================================================================

               SetInternalIds(dsIds)

               ' SetInternalIds runs just before this, after xmlNodeToEntity, so ids resolved from
               ' names override any id that the XML mapping assigned for those entities; if TimeId
               ' ended up empty on Modify, the validated value is restored.
               If _Action = CPObjectAction.Modify And Len(TimeId) = 0 Then
                   TimeId = sTimeId
               End If


               ' 0 is reached only when no exception occurred; errors recorded through SetError
               ' without an exception still end here with 0.
               lHR = 0
           Catch ex As Exception
               oMyException.CopyError(ex, True)
           Finally
               mCPEx.CopyError(oMyException, False)
               mCPEx.WriteLogs(False)
               oMyException.Dispose()
               xmlInputDocument = Nothing
           End Try
           ' The caller must also inspect mCPEx, since a warning such as "norow" does not change
           ' this result.
           Return lHR
       End Function
#End Region


   End Class
