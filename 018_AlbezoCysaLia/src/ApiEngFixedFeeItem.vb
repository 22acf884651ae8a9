' Exposes the schedule items of an engagement fixed fee (children of a parent fixed fee) to API
' callers and to COM. Callers can read the items as a DataSet or as XML, and can save a batch of
' adds, edits and deletes sent as XML. Save drives the write path: xmlToArray parses the batch,
' getFixedFeeItemObjects turns the stored schedule items into instances, and validateAll checks
' every row and fills the shared save-list field while recomputing the parent total.
' PopulateFixedFeeItems then copies that list onto the business entities, and the entity list is
' saved while the engagement is locked. TransXMLForSave builds the same batch XML from entity
' elements that carry an action, and uses getFixedFeeItemId to resolve missing ids. Property
' values live in the inherited mCPVars store; each method gathers its errors on a clone of mCPEx
' and copies them back in Finally.
Option Explicit On 

Imports System.Runtime.InteropServices
Imports Csla.Data
Imports Albezo.Base.UIBase
Imports Albezo.Base.BusinessBase


''' <summary>
''' AutoDual makes COM clients see a dual interface generated from the public members. The Guid
''' attribute pins the COM class identifier to ClassId, so registration keeps the same id from build
''' to build.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual), Guid(ApiEngFixedFeeItem.ClassId)>
Public Class ApiEngFixedFeeItem
       Inherits APIBase
       Implements Base.BusinessBase.IEngFixedFeeItemBase, IApiEngFixedFeeItem
       ''' <summary>
       ''' Kept as a constant so the Guid attribute on the class can refer to it. Treat it as an
       ''' opaque identifier and do not edit it, because COM clients bind to it.
       ''' </summary>
       Friend Const ClassId As String = "B0C59030-6D57-4963-8EB3-4EE14E1A50CE"
       Const _Entity As CPEntity = 30
       Const _mVersion As String = "15.00"
       Const _ExternalClient As Boolean = True

       ''' <summary>
       ''' Set by SetPropertiesByXML through ConvertAction. It is read there to decide whether a
       ''' blank fixedfeeid falls back to the current FixedFeeId, which happens only for EditObj and
       ''' DeleteObj. getFixedFeeItemId and GetEngagementByFixedFeeId reset it to 0 when they run.
       ''' </summary>
       Friend _Action As CPObjectAction
       Private _CreatedBy As Signature
       Private _UpdatedBy As Signature
       Private _Deleted As Boolean
       ''' <summary>
       ''' Backs BypassMetadataCheck. SetPropertiesByXML resets it on every call, to No when the XML
       ''' has no bypassmetadatacheck element. When it equals Yes, validateAll skips
       ''' validateMetadata for every row; SkipCustomProcedure still runs the metadata check and is
       ''' handed on to ApiMetadata.Validate.
       ''' </summary>
       Private _BypassMetadataCheck As Base.UIBase.CPMetadataCheck
       Private _mAction As Albezo.Base.BusinessBase.CPObjectAction
       ''' <summary>
       ''' Copied from the parent fixed fee entity in Save once the parent has been found.
       ''' </summary>
       Private _CustomerId As String
       ''' <summary>
       ''' Batch-level parent id. It comes from the parentfixedfeeid header in xmlToArray, or from
       ''' the argument in GetByParentFixedFeeId. Save uses it to find the engagement and the parent
       ''' entity, and toXML writes it back into the header. It is separate from the per-item
       ''' ParentFixedFeeId property held in mCPVars.
       ''' </summary>
       Private _ParentFixedFeeId As String
       ''' <summary>
       ''' Copied from the parent entity in Save before validateAll runs. validateFFItem reads it
       ''' from the host instance, not from the item being checked, as the earliest allowed
       ''' BillingDate for every item. Until Save sets it, it holds the DateTime default, so no date
       ''' fails that check.
       ''' </summary>
       Private _ParentBillingDate As DateTime
       ''' <summary>
       ''' Parent amount written into the XML header by toXML. Save first copies the stored parent
       ''' amount here, and validateAll then overwrites it with the recomputed total of the items.
       ''' </summary>
       Private _ParentBillingAmount As Decimal
       ''' <summary>
       ''' Set only by getFixedFeeItemObjects, and only when the stored item has a RevRec value.
       ''' validateDeleteFFItem refuses to delete such an item and returns -287.
       ''' </summary>
       Private _RevenueRecognized As Boolean
       ''' <summary>
       ''' Marks a stored item that the incoming batch refers to by FixedFeeId. validateAll sets it
       ''' to True on a match. Stored items still False after the loop are appended to the save list
       ''' unchanged, so their billing amounts stay in the parent total.
       ''' </summary>
       Private _Exist As Boolean
       ''' <summary>
       ''' Output of TransXMLForSave: a root-wrapped batch in the shape xmlToArray reads, or an
       ''' empty string when no item element was produced.
       ''' </summary>
       Friend _sXmlFixedFeeItems As String = String.Empty
       ''' <summary>
       ''' The save list. validateAll re-dimensions and fills it, and PopulateFixedFeeItems walks
       ''' it. Save also declares a local array of the same name for the output of xmlToArray. What
       ''' reaches PopulateFixedFeeItems is therefore this field, after validateAll has filled it,
       ''' not the local.
       ''' </summary>
       Dim arrApiEngFixedFeeItemForSave() As ApiEngFixedFeeItem
      

#Region "Initialization"

       ''' <summary>
       ''' mCPEx is created before initial runs, because initial and the base initialisation call
       ''' setSource on it.
       ''' </summary>
       Sub New()
           mCPEx = New ApiException
           initial()
       End Sub

       ''' <summary>
       ''' Resets the instance: base initialisation first, then the metadata mapping, then a fresh
       ''' empty Identity for every reference-valued property. The empty identities let xmlToArray
       ''' assign .Id and PopulateFixedFeeItems read .Id without null checks. SetPropertiesByXML
       ''' calls this again when bNotInitialize is False, to clear earlier values.
       ''' </summary>
       Protected Overrides Sub initial()
           MyBase.initial()
           mCPEx.setSource(New StackFrame)
           setMetadataFields()
           Engagement = New Identity
           WorkCode = New Identity
           WorkCodeCategory = New Identity
           WorkLocation = New Identity
           WorkLocationGroup = New Identity
           InvoiceGLAId = New Identity
       End Sub
       ''' <summary>
       ''' Registers each property name against the metadata field name used for validation. Some
       ''' entries also register a lowercase key and a DbType. validateMetadata passes the whole
       ''' mCPVars store to ApiMetadata.Validate, so a property missing from this list is not
       ''' checked there.
       ''' </summary>
       Private Sub setMetadataFields()

           With mCPVars
               .setMetadata("BillingAmount", "FFBillingAmount")
               .setMetadata("BillingDate", "FFBillingDate")
               .setMetadata("Deliverable", "FFDeliverable")
               .setMetadata("WorkCodeCategory", "FFWorkCat", "workcodecategory", DbType.Object)
               .setMetadata("WorkCode", "FFWorkCode", "workcode", DbType.Object)
               .setMetadata("WorkLocation", "FFWorkLoc", "worklocation", DbType.Object)
               .setMetadata("WorkLocationGroup", "FFWorkGrp", "worklocationgroup", DbType.Object)
               .setMetadata("UserDefinedFixedFeeId", "FixedFeeId")
               .setMetadata("Engagement", "Engagement")
               .setMetadata("FixedFeeId", "FixedFeeId", "fixedfeeid", System.Data.DbType.String)
               .setMetadata("Billed", "Billed", "billed", System.Data.DbType.Boolean)
               .setMetadata("RevRec", "RevRec", "revrec", System.Data.DbType.Decimal)
               .setMetadata("HasUsed", "HasUsed")
               .setMetadata("InvoiceWhenTaskCompleted", "FFInvWhenTaskCompleted", "invoicewhentaskcompleted", DbType.Boolean)
               .setMetadata("DoNotInvoice", "FFDoNotInvoice", "donotinvoice", DbType.Boolean)
               .setMetadata("InvoiceGLAId", "FFInvoiceGLAId", "invoiceglaid", DbType.Object)
               .setMetadata("AllowTaskLink", "FFAllowTaskLink", "allowtasklink", DbType.Boolean)
           End With

       End Sub

#End Region

#Region "Private Methods"
       ''' <summary>
       ''' Turns the stored schedule entities of a parent fixed fee into instances. Save passes the
       ''' result to validateAll as the originals that incoming rows are matched against. An empty
       ''' list leaves the result Nothing. Any exception discards the whole array and returns
       ''' Nothing, with the error copied to mCPEx.
       ''' </summary>
       Private Function getFixedFeeItemObjects(ByVal oFixedFeeScheduleEntityList As BusinessServices.Engagement.FixedFeeScheduleEntityList) As ApiEngFixedFeeItem()
           Dim oApiException As ApiException = mCPEx.Clone
           oApiException.setSource(New StackFrame)
           Dim arrApiEngFixedFeeItems() As ApiEngFixedFeeItem = Nothing
           Dim oApiEngFixedFeeItem As ApiEngFixedFeeItem
           Try
               mCPEx.setLogs(Base.UIBase.CPLogLevelType.Debug, "Fixedfee schedule entity list", "oFixedFeeScheduleEntityList:")

               If oFixedFeeScheduleEntityList Is Nothing = False And oFixedFeeScheduleEntityList.Count > 0 Then
                   ' The array is sized to the list count, so row runs from 0 to Count - 1 as the
                   ' For Each loop advances.
                   ReDim arrApiEngFixedFeeItems(oFixedFeeScheduleEntityList.Count - 1)

                   Dim row As Integer = 0

                   For Each oFixedFeeItemEntity As BusinessServices.Engagement.FixedFeeScheduleEntity In oFixedFeeScheduleEntityList

                       oApiEngFixedFeeItem = New ApiEngFixedFeeItem

                       With oApiEngFixedFeeItem
                           .FixedFeeId = ValidatedId(oFixedFeeItemEntity.FixedFeeID.ToString, False, False)
                           .Billed = DBNull2Nothing(oFixedFeeItemEntity.Billed)
                           .BillingAmount = DBNull2Nothing(oFixedFeeItemEntity.BillingAmount)
                           ' .Date drops the time part, so stored items compare by day against the
                           ' parent billing date in validateFFItem.
                           .BillingDate = DBNull2Nothing(oFixedFeeItemEntity.BillingDate.Date)
                           .Deliverable = DBNull2Nothing(oFixedFeeItemEntity.Deliverable)
                           .Prepaid = DBNull2Nothing(oFixedFeeItemEntity.Prepaid)
                           ' RevRec is copied only when the stored value is present, and the same
                           ' test sets _RevenueRecognized. That flag, not the RevRec value, is
                           ' what blocks deletion later.
                           If DBNull2Nothing(oFixedFeeItemEntity.RevRec) IsNot Nothing Then
                               .RevRec = DBNull2Nothing(oFixedFeeItemEntity.RevRec)
                               ._RevenueRecognized = True
                           End If

                           .UserDefinedFixedFeeId = DBNull2Nothing(oFixedFeeItemEntity.UserDefinedFixedFeeID)
                           ' Each reference is replaced only when the entity has an id. Otherwise
                           ' the empty Identity created by initial stays in place, so .Id reads
                           ' are still safe downstream.
                           If DBNull2Nothing(oFixedFeeItemEntity.WorkLocationGroupId) IsNot Nothing Then
                               .WorkLocationGroup = New Identity(oFixedFeeItemEntity.WorkLocationGroupId.ToString, oFixedFeeItemEntity.WorkLocationGroupId.Name)
                           End If
                           If DBNull2Nothing(oFixedFeeItemEntity.WorkLocationId) IsNot Nothing Then
                               .WorkLocation = New Identity(oFixedFeeItemEntity.WorkLocationId.ToString, oFixedFeeItemEntity.WorkLocationId.Name)
                           End If
                           If DBNull2Nothing(oFixedFeeItemEntity.WorkCodeCategoryID) IsNot Nothing Then
                               .WorkCodeCategory = New Identity(oFixedFeeItemEntity.WorkCodeCategoryID.ToString, oFixedFeeItemEntity.WorkCodeCategoryID.Name)
                           End If
                           If DBNull2Nothing(oFixedFeeItemEntity.WorkCodeID) IsNot Nothing Then
                               .WorkCode = New Identity(oFixedFeeItemEntity.WorkCodeID.ToString, oFixedFeeItemEntity.WorkCodeID.Name)
                           End If

                           .InvoiceWhenTaskCompleted = DBNull2Nothing(oFixedFeeItemEntity.InvoiceWhenTaskCompleted)
                           .DoNotInvoice = DBNull2Nothing(oFixedFeeItemEntity.DoNotInvoice)
                           If DBNull2Nothing(oFixedFeeItemEntity.InvoiceGLAId) IsNot Nothing Then
                               .InvoiceGLAId = New Identity(oFixedFeeItemEntity.InvoiceGLAId.Id.ToString, oFixedFeeItemEntity.InvoiceGLAId.Name)
                           End If

                           .AllowTaskLink = DBNull2Nothing(oFixedFeeItemEntity.AllowTaskLink)
                           ' Instances start not deleted and not matched (_Exist False), so
                           ' validateAll can mark which stored items the batch refers to.
                           .Deleted = False
                           ._Exist = False
                       End With
                       arrApiEngFixedFeeItems(row) = oApiEngFixedFeeItem
                       row = row + 1
                   Next
               End If
           Catch ex As Exception
               arrApiEngFixedFeeItems = Nothing
               oApiException.CopyError(ex, True)

           Finally
               mCPEx.copyError(oApiException, False)
               oApiException.WriteLogs(False)
               oApiException = Nothing
               oApiEngFixedFeeItem = Nothing
           End Try
           Return arrApiEngFixedFeeItems
       End Function

       ''' <summary>
       ''' Asks CheckCommand for the parent amount as a string. Numeric text is parsed, for example
       ''' "1500.00" gives 1500.00. "-10" records error -10 and any other text records -7. On those
       ''' paths, and on an exception, the function returns the Decimal default 0. Errors are copied
       ''' to mCPEx only when something was recorded.
       ''' </summary>
       Private Function getParentBillingAmount(ByVal sFixedFeeId As String) As Decimal
           Dim oApiException As ApiException = mCPEx.Clone
           oApiException.setSource(New StackFrame)
           Dim sReturnString As String = String.Empty
           Try
               If COMUtility.IsValidId(sFixedFeeId, False) = False Then
                   oApiException.setError(-7, "[sFixedFeeId]", True, "")
               End If
               InitializeGlobalContext()
               validateConnection()
               sReturnString = BusinessServices.Engagement.CheckCommand.GetParentBillingAmount(New System.Guid(sFixedFeeId)).ReturnString
               If (IsNumeric(sReturnString)) Then
                   Return Decimal.Parse(sReturnString)
               ElseIf (sReturnString = "-10") Then
                   oApiException.setError(-10, "This fixed fee does not exist.", False, "")
               Else
                   oApiException.setError(-7, "", False, "")

               End If
           Catch ex As Exception
               oApiException.CopyError(ex, False)
           Finally
               If oApiException.HasError Then
                   mCPEx.copyError(oApiException, True)
               End If
               oApiException.WriteLogs(False)
               oApiException = Nothing
           End Try
       End Function
       ''' <summary>
       ''' Renders the rows of table 0 as batch XML built from _FixedFeeItemXMLTemplate. The parent
       ''' id and amount in the header come from _ParentFixedFeeId and _ParentBillingAmount, so
       ''' callers must set those first. A null or empty DataSet, or any exception, yields an empty
       ''' string.
       ''' </summary>
       Private Function toXML(ByVal dsFixedFeeItem As DataSet) As String
           Dim oApiException As ApiException = mCPEx.Clone
           Dim oStackFrame As New StackFrame
           oApiException.setSource(oStackFrame)
           oStackFrame = Nothing
           Dim nodeXPath As System.Xml.XmlNode
           Dim nodeCloneTemp As System.Xml.XmlNode
           Dim nodeCloneChild As System.Xml.XmlNodeList
           Dim xmlFixedFeeItem As New System.Xml.XmlDocument
           Try
               mCPEx.setLogs(Base.UIBase.CPLogLevelType.Debug, "Fixed Fee Item dataset:", "dsFixedFeeItem")
               If dsFixedFeeItem IsNot Nothing AndAlso dsFixedFeeItem.Tables.Count > 0 AndAlso dsFixedFeeItem.Tables(0).Rows.Count > 0 Then
                   xmlFixedFeeItem.LoadXml(_FixedFeeItemXMLTemplate)
                   ' The XPath expressions start with //, so they search the whole document. The
                   ' template holds exactly one of each header element and one item.
                   Dim elEngFixedFeeItem As System.Xml.XmlElement = xmlFixedFeeItem.DocumentElement.SelectSingleNode("//engfixedfeeitem")
                   nodeXPath = elEngFixedFeeItem.SelectSingleNode("//parentfixedfeeid")
                   nodeXPath.InnerText = _ParentFixedFeeId

                   nodeXPath = elEngFixedFeeItem.SelectSingleNode("//parentbillingamount")
                   nodeXPath.InnerText = CStr(_ParentBillingAmount)

                   ''create fixed fee item
                   nodeXPath = xmlFixedFeeItem.SelectSingleNode("//item")
                   ' The template item is cloned once per row and the clone is filled. The
                   ' template item itself is removed after the loop, so the output holds only data
                   ' items, in row order.
                   For Each drv As DataRow In dsFixedFeeItem.Tables(0).Rows()
                       nodeCloneTemp = nodeXPath.Clone
                       nodeCloneChild = nodeCloneTemp.ChildNodes

                       'assign values
                       For i As Integer = 0 To nodeCloneChild.Count - 1
                           ' Children are matched by element name, so the output follows the
                           ' template's element order. Boolean columns become 1 or 0, for example
                           ' Billed True gives "1". deleted is written as 0 because these rows are
                           ' stored items. The column names read here must match the projection in
                           ' GetByParentFixedFeeId.
                           Select Case nodeCloneChild(i).Name
                               Case "fixedfeeid"
                                   nodeCloneChild(i).InnerText = CStr(DBNull2Empty(drv.Item("FixedFeeId").ToString, DbType.String))
                               Case "billingdate"
                                   nodeCloneChild(i).InnerText = CStr(DBNull2Empty(drv.Item("BillingDate").ToString, DbType.String))
                               Case "billingamount"
                                   nodeCloneChild(i).InnerText = CStr(DBNull2Empty(drv.Item("BillingAmount").ToString, DbType.String))
                               Case "deliverable"
                                   nodeCloneChild(i).InnerText = CStr(DBNull2Empty(drv.Item("Deliverable").ToString, DbType.String))
                               Case "billed"
                                   nodeCloneChild(i).InnerText = CStr(IIf(CBool(drv.Item("Billed")), 1, 0))
                               Case "userdefinedfixedfeeid"
                                   nodeCloneChild(i).InnerText = CStr(DBNull2Empty(drv.Item("UserDefinedFixedFeeId").ToString, DbType.String))
                               Case "worklocationgroupid"
                                   nodeCloneChild(i).InnerText = CStr(DBNull2Empty(drv.Item("WorkLocationGroupID").ToString, DbType.String))
                               Case "worklocationid"
                                   nodeCloneChild(i).InnerText = CStr(DBNull2Empty(drv.Item("WorkLocationID").ToString, DbType.String))
                               Case "workcodecategoryid"
                                   nodeCloneChild(i).InnerText = CStr(DBNull2Empty(drv.Item("WorkCodeCategoryId").ToString, DbType.String))
                               Case "workcodeid"
                                   nodeCloneChild(i).InnerText = CStr(DBNull2Empty(drv.Item("WorkCodeId").ToString, DbType.String))
                               Case "prepaid"
                                   nodeCloneChild(i).InnerText = CStr(IIf(CBool(drv.Item("Prepaid")), 1, 0))
                               Case "invoicewhentaskcompleted"
                                   nodeCloneChild(i).InnerText = CStr(IIf(CBool(drv.Item("InvoiceWhenTaskCompleted")), 1, 0))
                               Case "donotinvoice"
                                   nodeCloneChild(i).InnerText = CStr(IIf(CBool(drv.Item("DoNotInvoice")), 1, 0))
                               Case "invoiceglaid"
                                   nodeCloneChild(i).InnerText = CStr(DBNull2Empty(drv.Item("InvoiceGLAId").ToString, DbType.String))
                               Case "deleted"
                                   nodeCloneChild(i).InnerText = CStr(0)
                               Case "allowtasklink"
                                   nodeCloneChild(i).InnerText = CStr(IIf(CBool(drv.Item("allowtasklink")), 1, 0))
                           End Select
                       Next
                       elEngFixedFeeItem.AppendChild(nodeCloneTemp)
                   Next

                   'remove template node
                   elEngFixedFeeItem.RemoveChild(nodeXPath)
                   ' InnerXml includes the root wrapper, giving the same shape that
                   ' GetXMLStructure returns and that xmlToArray parses in Save.
                   toXML = xmlFixedFeeItem.InnerXml
               Else
                   toXML = ""
               End If
           Catch ex As Exception
               oApiException.CopyError(ex, False)
               toXML = ""
           Finally
               mCPEx.copyError(oApiException, False)
               oApiException.WriteLogs(False)
               oApiException = Nothing
           End Try
       End Function
       ''' <summary>
       ''' Checks a parsed batch and builds the save-list field and the new parent total. With no
       ''' originals every row must be an add. With originals, rows are matched by FixedFeeId and
       ''' stored items the batch leaves out are carried over. Validation failures are recorded on
       ''' oApiException; the function returns False only when an exception is caught.
       ''' </summary>
       Private Function validateAll(ByVal arrApiEngFixedFeeItems() As ApiEngFixedFeeItem, Optional ByVal arrOriginalApiEngFixedFeeItems() As ApiEngFixedFeeItem = Nothing) As Boolean
           Dim oApiException As ApiException = mCPEx.Clone
           oApiException.setSource(New StackFrame)
           Dim shIndex As Short
           Dim oCPLogs As Albezo.CommonServices.DataTypes.CPLogs
           Dim x As Integer
           Dim y As Integer
           Dim k As Integer
           Dim foundExisting As Boolean
           Dim newTotalBillingAmount As Decimal = 0
           Try
               'when Add and Edit, arrApiEngFixedFeeItems.Lenght and PopulateFixedFeeItems() output must be the same
               ReDim arrApiEngFixedFeeItemForSave(arrApiEngFixedFeeItems.Length - 1)
               Dim nIndex As Integer = 0
               'for add items
               If arrOriginalApiEngFixedFeeItems Is Nothing Then
                   For x = 0 To arrApiEngFixedFeeItems.Length - 1
                       If Trim(arrApiEngFixedFeeItems(x).FixedFeeId).Length <> 0 Then
                           oApiException.setError(-9, "This fixed fee item does not exist. Remove the value of the fixedfeeid for adding." & arrApiEngFixedFeeItems(x).FixedFeeId, True, "")
                       End If
                       If arrApiEngFixedFeeItems(x).Deleted = True Then
                           oApiException.setError(-9, "This fixed fee item does not exist, so it can be deleted. Set Deleted to 0 in row " & CStr(x + 1), True, "")
                       End If
                       'validation
                       y = validateFFItem(arrApiEngFixedFeeItems(x))
                       If y <> 0 Then
                           oApiException.setError(y, "Validation failed in row " & CStr(x + 1), True, "")
                       End If

                       ' Every add row counts towards the parent total. For example, rows of 100
                       ' and 250 make the parent amount 350.
                       newTotalBillingAmount = newTotalBillingAmount + arrApiEngFixedFeeItems(x).BillingAmount

                       ' Unless the bypass is Yes, every metadata log is copied onto this call's
                       ' logs, followed by one -89 error that carries the count of failures.
                       If BypassMetadataCheck <> Albezo.Base.UIBase.CPMetadataCheck.Yes Then
                           oCPLogs = validateMetadata(arrApiEngFixedFeeItems(x))
                           If oCPLogs.Count > 0 Then
                               For shIndex = 0 To oCPLogs.Count - 1
                                   oApiException.addLog(oCPLogs(shIndex))
                               Next
                               oApiException.setError(-89, CStr(oCPLogs.Count) & " items failed.", True, "")
                           End If
                       End If


                       arrApiEngFixedFeeItemForSave(nIndex) = arrApiEngFixedFeeItems(x)
                       nIndex = nIndex + 1
                   Next
               Else
                   ' Edit mode: rows with an id must match a stored item, rows without an id are
                   ' new, and stored items that are not mentioned are kept.
                   For x = 0 To arrApiEngFixedFeeItems.Length - 1
                       foundExisting = False
                       'check if FixedFeeId is provided when Deleted = true 
                       If Trim(arrApiEngFixedFeeItems(x).FixedFeeId).Length = 0 And arrApiEngFixedFeeItems(x).Deleted = True Then
                           oApiException.setError(-9, "Deleted is on, but FixedFeeId is not provided for in " & CStr(x + 1), True, "")
                       End If

                       ' Linear search with an exact string compare on FixedFeeId. On a match,
                       ' Exit For leaves y on the matched stored item, and the code below reads it
                       ' through y.
                       If Trim(arrApiEngFixedFeeItems(x).FixedFeeId).Length <> 0 Then
                           For y = 0 To arrOriginalApiEngFixedFeeItems.Length - 1
                               If arrOriginalApiEngFixedFeeItems(y).FixedFeeId = arrApiEngFixedFeeItems(x).FixedFeeId Then
                                   foundExisting = True
                                   Exit For
                               End If
                           Next

                           If foundExisting Then
                               arrOriginalApiEngFixedFeeItems(y)._Exist = True
                           Else
                               oApiException.setError(-9, "This fixed fee item does not exist: " & arrApiEngFixedFeeItems(x).FixedFeeId, True, "")
                           End If
                       End If


                       ' Deletes are checked against the stored item's flags (billed, revenue
                       ' recognized, used), not the request's. Deleted rows add nothing to the
                       ' total.
                       If arrApiEngFixedFeeItems(x).Deleted Then
                           k = validateDeleteFFItem(arrOriginalApiEngFixedFeeItems(y))
                           If k <> 0 Then
                               '-286,-287,-288
                               oApiException.setError(k, "[FixedFeeId]: " & arrApiEngFixedFeeItems(x).FixedFeeId, True, "")
                           End If
                       Else
                           ' A stored item that is already billed cannot be edited, and -351 is
                           ' recorded. New rows skip this test because foundExisting is False.
                           If foundExisting Then
                               If arrOriginalApiEngFixedFeeItems(y).Billed Then
                                   oApiException.setError(-351, "[FixedFeeId]: " & arrApiEngFixedFeeItems(x).FixedFeeId, True, "")


                               End If
                           End If

                           k = validateFFItem(arrApiEngFixedFeeItems(x))
                           If k <> 0 Then
                               oApiException.setError(k, "[FixedFeeId]: " & arrApiEngFixedFeeItems(x).FixedFeeId, True, "")
                           End If

                           If BypassMetadataCheck <> Albezo.Base.UIBase.CPMetadataCheck.Yes Then
                               ' A matched row is validated as an edit against the stored values.
                               ' An unmatched row is validated as an add.
                               If foundExisting Then
                                   oCPLogs = validateMetadata(arrApiEngFixedFeeItems(x), arrOriginalApiEngFixedFeeItems(y))
                               Else
                                   oCPLogs = validateMetadata(arrApiEngFixedFeeItems(x))
                               End If


                               If oCPLogs.Count > 0 Then
                                   For shIndex = 0 To oCPLogs.Count - 1
                                       oApiException.addLog(oCPLogs(shIndex))
                                   Next
                                   oApiException.setError(-89, CStr(oCPLogs.Count) & " items failed.", True, "")
                               End If
                           End If


                           ' Only rows that are not deleted count towards the parent total.
                           newTotalBillingAmount = newTotalBillingAmount + arrApiEngFixedFeeItems(x).BillingAmount
                       End If

                       ' Every input row goes into the save list, deletes included, so that
                       ' PopulateFixedFeeItems can remove them from the entity collection.
                       arrApiEngFixedFeeItemForSave(nIndex) = arrApiEngFixedFeeItems(x)
                       nIndex = nIndex + 1
                   Next

                   ' Stored items not named in the batch are kept and their amounts added. For
                   ' example, with stored A = 100, B = 200 and C = 300, a batch that edits A to
                   ' 150 and deletes B yields the list A, B, C and a total of 150 + 300 = 450.
                   For y = 0 To arrOriginalApiEngFixedFeeItems.Length - 1
                       If arrOriginalApiEngFixedFeeItems(y)._Exist = False Then
                           newTotalBillingAmount = newTotalBillingAmount + arrOriginalApiEngFixedFeeItems(y).BillingAmount
                           ReDim Preserve arrApiEngFixedFeeItemForSave(nIndex)
                           arrApiEngFixedFeeItemForSave(nIndex) = arrOriginalApiEngFixedFeeItems(y)
                           nIndex = nIndex + 1
                       End If
                   Next
               End If


               'Set the parent billing amount.
               _ParentBillingAmount = newTotalBillingAmount
               ' The total is written both to the field, which toXML reads, and to the mCPVars
               ' property, which Save copies onto the parent entity before PopulateFixedFeeItems
               ' runs.
               ParentBillingAmount = newTotalBillingAmount

               Return True
           Catch ex As Exception
               validateAll = False
               oApiException.CopyError(ex, True)
           Finally
               If oApiException.HasError Then
                   oApiException.WriteLogs(False)
               End If
               oApiException = Nothing
           End Try
       End Function
       ''' <summary>
       ''' Returns the first applicable refusal code for deleting a stored item: -286 when billed,
       ''' -287 when revenue is recognized, -288 when checkFixedFeeItemUsed reports use, and 0
       ''' otherwise. The order matters: a billed item reports -286 even if it is also used.
       ''' </summary>
       Private Function validateDeleteFFItem(ByVal oApiEngFixedFeeItem As ApiEngFixedFeeItem) As Integer
           Dim oApiException As ApiException = mCPEx.Clone
           oApiException.setSource(New StackFrame)
           Try
               With oApiEngFixedFeeItem
                   'Billed. 
                   If .Billed = True Then
                       Return -286
                   End If

                   'Revenue recognized. 
                   If ._RevenueRecognized = True Then
                       Return -287
                   End If

                   'Used in a projection. AND Used on a project task.

                   If checkFixedFeeItemUsed(.FixedFeeId) = True Then
                       Return -288
                   End If
               End With
               Return 0
           Catch ex As Exception
               oApiException.CopyError(ex, True)
           Finally
               If oApiException.HasError Then
                   oApiException.WriteLogs(False)
               End If
               oApiException = Nothing
           End Try
       End Function
       ''' <summary>
       ''' Asks CheckCommand whether the item is referenced and returns its Found flag. On any
       ''' exception it returns True, so a failed check blocks deletion (-288) and makes GetById
       ''' report HasUsed as True.
       ''' </summary>
       Private Function checkFixedFeeItemUsed(ByVal sFixedFeeId As String) As Boolean
           Dim oApiException As ApiException = mCPEx.Clone
           oApiException.setSource(New StackFrame)
           Try
               InitializeGlobalContext()
               validateConnection()
               Return BusinessServices.Engagement.CheckCommand.CheckFixedFeeItemIsUsed(New System.Guid(sFixedFeeId)).Found
           Catch ex As Exception
               checkFixedFeeItemUsed = True
               oApiException.CopyError(ex, False)
           Finally
               If oApiException.HasError Then
                   mCPEx.copyError(oApiException, True)
               End If
               oApiException.WriteLogs(False)
               oApiException = Nothing

           End Try
       End Function
       
       ' For internal use
       Friend Function validateFFItem(ByVal oApiEngFixedFeeItem As ApiEngFixedFeeItem) As Integer
           ' Item-level rules in order, with the first failure returned: blank Deliverable (-802),
           ' BillingDate never assigned (-817), date before the host's parent billing date (-801),
           ' amount out of range (-284), blank WorkCode id (-802), and CanCreateFFItem refusing
           ' (-800). The method returns 0 when every rule passes.
           Dim oApiException As ApiException = mCPEx.Clone
           oApiException.setSource(New StackFrame)
           Try
               With oApiEngFixedFeeItem
                   'deliverable
                   If Trim(.Deliverable).Length = 0 Then
                       Return -802
                   End If
                   'billingdate
                   If .mCPVars("BillingDate").ValueAssigned = False Then
                       Return -817
                   End If
                   ' _ParentBillingDate belongs to the host instance that Save filled, not to the
                   ' item, so every row is held to the same bound.
                   If .BillingDate < _ParentBillingDate Then
                       Return -801
                   End If

                   ' The amount must lie strictly between -10^14 and 10^14. For example
                   ' 99,999,999,999,999.99 passes, while 100,000,000,000,000 returns -284.
                   If CDbl(.BillingAmount) <= -Math.Pow(10, 14) Or CDbl(.BillingAmount) >= Math.Pow(10, 14) Then
                       Return -284
                   End If

                   If Trim(.WorkCode.id).Length = 0 Then
                       Return -802
                   End If
                   ' Uses the item's own ParentFixedFeeId, which xmlToArray copies from the batch
                   ' header.
                   If CanCreateFFItem(.ParentFixedFeeId.ToString) = False Then
                       Return -800
                   End If
               End With

               Return 0
           Catch ex As Exception
               oApiException.CopyError(ex, True)
           Finally
               If oApiException.HasError Then
                   oApiException.WriteLogs(False)
               End If
               oApiException = Nothing
           End Try
       End Function

       ''' <summary>
       ''' Returns False when the query finds any non-deleted row with ScheduleItem = 0 that names
       ''' the given id as its parent, or that is that id itself under the query's second parent
       ''' condition. Otherwise it returns True. An exception leaves the result True and copies the
       ''' error to mCPEx.
       ''' </summary>
       Private Function CanCreateFFItem(ByVal sParentFixedFeeId As String) As Boolean
           Dim oApiException As ApiException = mCPEx.Clone
           oApiException.setSource(New StackFrame)
           Dim ds As New DataSet
           Dim oApiLookup As New ApiLookup
           Dim CmdText As String = String.Empty
           Dim Parameters As ArrayList
           Dim ReturnValue As Boolean = True
           Try
               oApiLookup.CPConnection = mCPCon
               ' The id is sent as the @ParentFixedFeeId parameter rather than being joined into
               ' the SQL text.
               CmdText = "Select top 1 * from FixedFeeSchedule where ((@ParentFixedFeeId = ParentFixedFeeId) or (@ParentFixedFeeId = FixedFeeID and ParentFixedFeeId <> '00000000-0000-0000-0000-000000000000')) and ScheduleItem = 0 and Deleted = 0"
               Parameters = New ArrayList
               Parameters.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@ParentFixedFeeId", DbType.String, sParentFixedFeeId))
               ds = oApiLookup.executeDataSet(CmdText, Parameters, CommandType.Text)
               If ds IsNot Nothing Then
                   If ds.Tables(0).Rows.Count <> 0 Then
                       ReturnValue = False
                   End If
               End If
           Catch ex As Exception
               oApiException.CopyError(ex, False)
           Finally
               If oApiException.HasError Then
                   mCPEx.copyError(oApiException, True)
               End If
               oApiException.WriteLogs(False)
               oApiException.Dispose()
               oApiException = Nothing
               ds.Dispose()
           End Try
           Return ReturnValue
       End Function

       ''' <summary>
       ''' Runs the metadata validator over an item's mCPVars. With no existing item it validates as
       ''' AddObj. With one it validates as EditObj, passing the FixedFeeId and the stored values so
       ''' the validator can compare them. It returns the validator's logs; callers treat a positive
       ''' Count as failure.
       ''' </summary>
       Friend Function validateMetadata(ByVal oApiFixedFeeItem As ApiEngFixedFeeItem, Optional ByVal oExistingApiFixedFeeItem As ApiEngFixedFeeItem = Nothing) As Albezo.CommonServices.DataTypes.CPLogs
           Dim oApiException As ApiException = mCPEx.Clone
           oApiException.setSource(New StackFrame)
           Dim oMetadataErrors As Albezo.CommonServices.DataTypes.CPLogs = New Albezo.CommonServices.DataTypes.CPLogs
           Dim oApiMetadata As ApiMetadata = New ApiMetadata
           oApiMetadata.CPConnection = mCPCon

           Try
               If oExistingApiFixedFeeItem Is Nothing Then
                   oMetadataErrors = oApiMetadata.Validate(CPEntity.engfixedfeeitem, oApiFixedFeeItem.mCPVars, BypassMetadataCheck, CPObjectAction.AddObj, "", Nothing, "")
               Else
                   oMetadataErrors = oApiMetadata.Validate(CPEntity.engfixedfeeitem, oApiFixedFeeItem.mCPVars, BypassMetadataCheck, CPObjectAction.EditObj, oApiFixedFeeItem.FixedFeeId, oExistingApiFixedFeeItem.mCPVars, "")
               End If

               If oMetadataErrors Is Nothing = False Then
                   Dim i As Integer = oMetadataErrors.Count
                   If i = 0 Then
                       oApiException.setLogs(CPLogLevelType.Information, "Validate Metadata successfully.", "")
                   Else
                       oApiException.setLogs(CPLogLevelType.Information, CStr(i), "Total not valid fields:")
                       oApiException.Logs.append(oMetadataErrors)
                   End If
               End If
           Catch ex As Exception
               oApiException.CopyError(ex, False)
           Finally
               oApiMetadata = Nothing
               If oApiException.HasError Then
                   mCPEx.copyError(oApiException, True)
               End If
               oApiException.WriteLogs(False)
               oApiException = Nothing
           End Try
           Return oMetadataErrors
       End Function
       ''' <summary>
       ''' Parses batch XML. The parentfixedfeeid header goes into _ParentFixedFeeId, and
       ''' parentbillingamount goes into ParentBillingAmount when numeric. Each item element becomes
       ''' a new instance carrying that parent id. With no item element it records -9 and returns
       ''' Nothing.
       ''' </summary>
       Private Function xmlToArray(ByVal sXmlFixedFeeItems As String) As ApiEngFixedFeeItem()
           Dim oApiException As ApiException = mCPEx.Clone
           Dim oStackFrame As New StackFrame
           oApiException.setSource(oStackFrame)
           oStackFrame = Nothing
           Dim arrApiEngFixedFeeItems() As ApiEngFixedFeeItem = Nothing
           Dim xmlDoc As Xml.XmlDocument = New Xml.XmlDocument
           Dim oFixedFeeItem As ApiEngFixedFeeItem
           Try
               mCPEx.SetLogs(CPLogLevelType.Debug, sXmlFixedFeeItems, "sXmlFixedFeeItems:")
               xmlDoc.LoadXml(sXmlFixedFeeItems)

               If xmlDoc IsNot Nothing Then
                   Dim xmlData As Xml.XmlNode = xmlDoc.SelectSingleNode("//parentfixedfeeid")
                   Dim xmlAmt As Xml.XmlNode = xmlDoc.SelectSingleNode("//parentbillingamount")

                   If xmlData IsNot Nothing Then
                       _ParentFixedFeeId = xmlData.InnerText
                   End If

                   ' The header amount is applied only when it is non-blank and numeric. For
                   ' example "abc" leaves the previous value in place.
                   If Trim(xmlAmt.InnerText).Length <> 0 Then
                       If IsNumeric(xmlAmt.InnerText) Then
                           ParentBillingAmount = xmlAmt.InnerText
                       End If
                   End If
                   
                   Dim itemNodes As Xml.XmlNodeList = xmlDoc.SelectNodes("//item")
                   If itemNodes.Count > 0 Then
                       ReDim arrApiEngFixedFeeItems(itemNodes.Count - 1)
                       For i As Integer = 0 To itemNodes.Count - 1
                           oFixedFeeItem = New ApiEngFixedFeeItem
                           ' XmlElement.Item(name) returns the first child with that name, so each
                           ' item must carry every child read below, which is the template's full
                           ' set. A missing child makes the InnerText read throw.
                           With CType(itemNodes.Item(i), Xml.XmlElement)

                               oFixedFeeItem.ParentFixedFeeId = _ParentFixedFeeId
                               oFixedFeeItem.FixedFeeId = ValidatedId(.Item("fixedfeeid").InnerText, False, False)
                               ' A non-date billingdate is left unassigned rather than defaulted,
                               ' so validateFFItem later reports -817 for it.
                               If IsDate(Trim(.Item("billingdate").InnerText)) Then
                                   oFixedFeeItem.BillingDate = .Item("billingdate").InnerText
                               End If
                               ' A non-numeric or blank amount becomes 0 rather than failing, and
                               ' still counts as 0 in the parent total.
                               If IsNumeric(Trim(.Item("billingamount").InnerText)) Then
                                   oFixedFeeItem.BillingAmount = .Item("billingamount").InnerText
                               Else
                                   oFixedFeeItem.BillingAmount = 0
                               End If

                               oFixedFeeItem.Deliverable = .Item("deliverable").innertext
                               oFixedFeeItem.Billed = Empty2Nothing(.Item("billed").innertext, DbType.Boolean, COMUtility.CPRetType.ReturnNothing, "")

                               oFixedFeeItem.UserDefinedFixedFeeId = .Item("userdefinedfixedfeeid").innertext
                               oFixedFeeItem.WorkLocationGroup.Id = .Item("worklocationgroupid").innertext
                               oFixedFeeItem.WorkLocation.Id = .Item("worklocationid").innertext
                               oFixedFeeItem.WorkCodeCategory.Id = .Item("workcodecategoryid").innertext
                               oFixedFeeItem.WorkCode.Id = .Item("workcodeid").innertext
                               oFixedFeeItem.Prepaid = Empty2Nothing(.Item("prepaid").innertext, DbType.Boolean, COMUtility.CPRetType.ReturnNothing, "")

                               oFixedFeeItem.InvoiceWhenTaskCompleted = Empty2Nothing(.Item("invoicewhentaskcompleted").innertext, DbType.Boolean, COMUtility.CPRetType.ReturnNothing, "")
                               oFixedFeeItem.DoNotInvoice = Empty2Nothing(.Item("donotinvoice").innertext, DbType.Boolean, COMUtility.CPRetType.ReturnNothing, "")
                               ' Blank text becomes Guid.Empty's string, so the id stays a
                               ' well-formed GUID. PopulateFixedFeeItems then passes the non-empty
                               ' id test and converts it with New Guid.
                               If String.Compare(.Item("invoiceglaid").innertext, String.Empty, True) = 0 Then
                                   oFixedFeeItem.InvoiceGLAId = New Identity(System.Guid.Empty.ToString)
                               Else
                                   oFixedFeeItem.InvoiceGLAId = New Identity(.Item("invoiceglaid").innertext.ToString)
                               End If

                               oFixedFeeItem.Deleted = Empty2Nothing(.Item("deleted").innertext, DbType.Boolean, COMUtility.CPRetType.ReturnNothing, "")
                               oFixedFeeItem.AllowTaskLink = Empty2Nothing(.Item("allowtasklink").innertext, DbType.Boolean, COMUtility.CPRetType.ReturnNothing, "")

                           End With
                           arrApiEngFixedFeeItems(i) = oFixedFeeItem


                       Next
                   Else
                       oApiException.setError(-9, "There is no item node.", False, "")
                   End If
               End If

           Catch ex As Exception
               oApiException.CopyError(ex, False)
           Finally
               mCPEx.CopyError(oApiException, False)
               oApiException.WriteLogs(False)
               oApiException = Nothing
               oFixedFeeItem = Nothing
           End Try
           Return arrApiEngFixedFeeItems
       End Function
#End Region

#Region "Public Methods"

       ''' <summary>
       ''' Validates the engagement id, loads its fixed fee list and projects each entry. The
       ''' projection fills a DataSet through the CSLA ObjectAdapter, so each projected property
       ''' becomes a column. A null DataSet records -9 and an empty table records -10, but the
       ''' DataSet is still returned; an exception returns Nothing.
       ''' </summary>
       Public Function GetByEngagementId(ByVal sEngagementId As String) As System.Data.DataSet Implements IApiEngFixedFeeItem.GetByEngagementId
           Dim oApiException As ApiException = mCPEx.Clone
           oApiException.setSource(New StackFrame)
           Dim ds As New DataSet
           Dim _objectAdapter As New ObjectAdapter
           Dim arglist As Object = Nothing

           Try
               mCPEx.setLogs(CPLogLevelType.Debug, sEngagementId, "sEngagementId:")
               If COMUtility.IsValidId(sEngagementId, False) = False Then
                   oApiException.setError(-7, "[sEngagementId]", True, "")
               End If
               InitializeGlobalContext()
               validateConnection()

               Dim oFixedFeeItemList As CommonServices.Shared.NameValueLists.EngagementsFixedFeeNameValueList = CommonServices.Shared.NameValueLists.EngagementsFixedFeeNameValueList.GetFixedFeeItemByEngagementId(New System.Guid(sEngagementId))
               ' The projected property names and their order set the DataSet column names and
               ' order that callers see.
               arglist = (From item In oFixedFeeItemList
                           Select item.Value.FixedFeeId,
                                  item.Value.EngagementId,
                                  item.Value.BillingDate,
                                  item.Value.BillingAmount,
                                  item.Value.Deliverable,
                                  item.Value.Billed,
                                  item.Value.CreatedOn,
                                  item.Value.CreatedBy,
                                  item.Value.UpdatedOn,
                                  item.Value.UpdatedBy,
                                  item.Value.RevRec,
                                  item.Value.UserDefinedfixedFeeID,
                                  item.Value.Prepaid,
                                  item.Value.ParentFixedFeeId,
                                  item.Value.WorkLocationGroupID,
                                  item.Value.WorkLocationGroup,
                                  item.Value.WorkLocationID,
                                  item.Value.WorkLocation,
                                  item.Value.WorkCodeCategoryId,
                                  item.Value.WorkCodeCategory,
                                  item.Value.WorkCodeId,
                                  item.Value.WorkCode,
                                  item.Value.ParentBillingAmount,
                                  item.Value.InvoiceGLAId,
                                  item.Value.InvoiceWhenTaskCompleted,
                                  item.Value.DoNotInvoice,
                                  item.Value.AllowTaskLink).ToList
               _objectAdapter.Fill(ds, arglist)

               If ds Is Nothing Then
                   oApiException.setError(-9, "[GetByEngagementId]", False, "")
               ElseIf ds.Tables.Count > 0 And ds.Tables(0).Rows.Count < 1 Then
                   oApiException.setError(-10, "[GetByEngagementId]", False, "")
               End If

               Return (ds)
           Catch ex As Exception
               GetByEngagementId = Nothing
               oApiException.CopyError(ex, True)
           Finally
               mCPEx.CopyError(oApiException, False)
               oApiException.WriteLogs(False)
               oApiException = Nothing
           End Try
       End Function
       ''' <summary>
       ''' Converts entity elements that carry an action child into batch XML in _sXmlFixedFeeItems.
       ''' The actions are "1"/"create" for add, "2"/"update" for edit and "3"/"delete" for delete.
       ''' The parent id comes from this instance's ParentFixedFeeId, and the parent amount only
       ''' from the first element. An element without an action child throws when its action is
       ''' read.
       ''' </summary>
       Friend Sub TransXMLForSave(ByVal newElementList As System.Collections.IEnumerable)
           Dim oApiException As ApiException = mCPEx.Clone
           oApiException.setSource(New StackFrame)
           Dim sFixedFeeItemUserDefinedId As String = String.Empty
           Dim sFixedFeeItemDeliverable As String = String.Empty
           Dim dFixedFeeItemBillingAmount As Decimal = Decimal.MinValue
           Dim dtFixedFeeItemBillngDate As DateTime = Nothing
           Dim sExistingFixedFeeItemId As String = String.Empty
           Dim bAddNode As Boolean = False
           Dim firstRoundFlag As Boolean = True
           Try
               ''Loop the Entity newElementlist
               ''Pick up the new item for add;
               ''Pick up the item which has the same user defined id or Deliverable or BillingAmount or BillingDate
               ''Pick up the item which has the same action
               'Action=1: add, Action=2:Edit, Action=3:delete
               'assign values
               Dim sXmlFixedFeeItems As System.Xml.Linq.XElement
               Dim item As system.xml.linq.XElement
               Dim elParentBillingAmount As system.xml.linq.XElement = Nothing
               Dim element As system.xml.linq.XElement
               Dim xmlDoc As System.Xml.Linq.XElement
               xmlDoc = New Xml.Linq.XElement("engfixedfeeitem")

               'add parentfixedfeeid
               element = New System.Xml.Linq.XElement("parentfixedfeeid")
               element.Value = ParentFixedFeeId
               xmlDoc.add(element)
               element = Nothing

               For Each entityItem As System.Xml.Linq.XElement In newElementList

                   ' Only the first element's parentbillingamount is used. Later elements cannot
                   ' change the header value.
                   If firstRoundFlag Then
                       elParentBillingAmount = New System.Xml.Linq.XElement("parentbillingamount")
                       If entityItem.Element("parentbillingamount") IsNot Nothing Then
                           elParentBillingAmount.Value = entityItem.Element("parentbillingamount").Value
                       Else
                           elParentBillingAmount.Value = String.Empty
                       End If
                       firstRoundFlag = False
                   End If

                   bAddNode = False
                   sExistingFixedFeeItemId = String.Empty
                   ' An edit without an id is resolved by looking up the stored item through
                   ' user-defined id, deliverable, amount and date. Decimal.MinValue and Nothing
                   ' mark criteria that were not supplied. If no id is found, the element is left
                   ' out of the batch.
                   If entityItem.Element("action").Value.Trim = "2" OrElse entityItem.Element("action").Value.Trim.ToLower = "update" Then
                       If entityItem.Element("fixedfeeid") Is Nothing OrElse entityItem.Element("fixedfeeid").Value.Trim.Length = 0 Then
                           'search userdefinedfeeitemid or deliverable or billingamount or billingdate
                           sFixedFeeItemUserDefinedId = String.Empty
                           sFixedFeeItemDeliverable = String.Empty
                           dFixedFeeItemBillingAmount = Decimal.MinValue
                           dtFixedFeeItemBillngDate = Nothing

                           If entityItem.Element("userdefinedfixedfeeid") IsNot Nothing Then
                               sFixedFeeItemUserDefinedId = Trim(entityItem.Element("userdefinedfixedfeeid").Value)
                           End If

                           If entityItem.Element("deliverable") IsNot Nothing Then
                               sFixedFeeItemDeliverable = Trim(entityItem.Element("deliverable").Value)
                           End If

                           If entityItem.Element("billingamount") IsNot Nothing Then
                               If IsNumeric(entityItem.Element("billingamount").Value) Then
                                   dFixedFeeItemBillingAmount = entityItem.Element("billingamount").Value
                               End If
                           End If

                           If entityItem.Element("billingdate") IsNot Nothing Then
                               If IsDate(entityItem.Element("billingdate").Value) Then
                                   dtFixedFeeItemBillngDate = entityItem.Element("billingdate").Value
                               End If
                           End If

                           'search FixedFeeItemId
                           If ParentFixedFeeId.Length > 0 Then
                               ' The lookup needs a parent id. With a blank ParentFixedFeeId
                               ' nothing is searched, and an edit without an id is dropped.
                               sExistingFixedFeeItemId = getFixedFeeItemId(ParentFixedFeeId, sFixedFeeItemUserDefinedId, sFixedFeeItemDeliverable, dFixedFeeItemBillingAmount, dtFixedFeeItemBillngDate)
                           End If

                           If sExistingFixedFeeItemId.Length > 0 Then
                               bAddNode = True
                           End If


                       Else
                           bAddNode = True
                       End If
                   Else
                       bAddNode = True
                   End If

                   If bAddNode Then

                       item = New System.Xml.Linq.XElement("item")
                       'add fixedfeeitemid
                       element = New System.Xml.Linq.XElement("fixedfeeid")
                       ' The id is chosen in this order: the looked-up id, then blank for create
                       ' actions so validateAll treats the row as new, then the id given in the
                       ' element.
                       If sExistingFixedFeeItemId.Length > 0 Then
                           element.Value = sExistingFixedFeeItemId
                       Else
                           'add fixedfeeitemid
                           If entityItem.Element("fixedfeeid") IsNot Nothing Then

                               If entityItem.Element("action").Value.Trim = "1" OrElse entityItem.Element("action").Value.Trim.ToLower = "create" Then
                                   element.Value = String.Empty
                               Else
                                   element.Value = entityItem.Element("fixedfeeid").Value
                               End If
                           Else
                               element.Value = String.Empty
                           End If
                       End If
                       item.Add(element)
                       element = Nothing

                       'add billingdate
                       element = New System.Xml.Linq.XElement("billingdate")
                       If entityItem.Element("billingdate") IsNot Nothing Then
                           element.Value = entityItem.Element("billingdate").Value
                       Else
                           element.Value = String.Empty
                       End If
                       item.Add(element)
                       element = Nothing

                       'add billingamount
                       element = New System.Xml.Linq.XElement("billingamount")
                       If entityItem.Element("billingamount") IsNot Nothing Then
                           element.Value = entityItem.Element("billingamount").Value
                       Else
                           element.Value = String.Empty
                       End If
                       item.Add(element)
                       element = Nothing

                       'add deliverable
                       element = New System.Xml.Linq.XElement("deliverable")
                       If entityItem.Element("deliverable") IsNot Nothing Then
                           element.Value = entityItem.Element("deliverable").Value
                       Else
                           element.Value = String.Empty
                       End If
                       item.Add(element)
                       element = Nothing

                       'add billed
                       element = New System.Xml.Linq.XElement("billed")
                       If entityItem.Element("billed") IsNot Nothing Then
                           element.Value = entityItem.Element("billed").Value
                       Else
                           element.Value = String.Empty
                       End If
                       item.Add(element)
                       element = Nothing

                       'add userdefinedfixedfeeid
                       element = New System.Xml.Linq.XElement("userdefinedfixedfeeid")
                       If entityItem.Element("userdefinedfixedfeeid") IsNot Nothing Then
                           element.Value = entityItem.Element("userdefinedfixedfeeid").Value
                       Else
                           element.Value = String.Empty
                       End If
                       item.Add(element)
                       element = Nothing

                       'add worklocationgroupid
                       element = New System.Xml.Linq.XElement("worklocationgroupid")
                       ' Reference ids come from a nested id child, for example
                       ' <workcode><id>…</id></workcode> becomes <workcodeid>. A reference without
                       ' an id child gives an empty value.
                       If entityItem.Element("worklocationgroup") IsNot Nothing AndAlso entityItem.Element("worklocationgroup").Element("id") IsNot Nothing Then
                           element.Value = entityItem.Element("worklocationgroup").Element("id").Value
                       Else
                           element.Value = String.Empty
                       End If
                       item.Add(element)
                       element = Nothing

                       'add worklocationid
                       element = New System.Xml.Linq.XElement("worklocationid")
                       If entityItem.Element("worklocation") IsNot Nothing AndAlso entityItem.Element("worklocation").Element("id") IsNot Nothing Then
                           element.Value = entityItem.Element("worklocation").Element("id").Value
                       Else
                           element.Value = String.Empty
                       End If
                       item.Add(element)
                       element = Nothing

                       'add workcodecategoryid
                       element = New System.Xml.Linq.XElement("workcodecategoryid")
                       If entityItem.Element("workcodecategory") IsNot Nothing AndAlso entityItem.Element("workcodecategory").Element("id") IsNot Nothing Then
                           element.Value = entityItem.Element("workcodecategory").Element("id").Value
                       Else
                           element.Value = String.Empty
                       End If
                       item.Add(element)
                       element = Nothing

                       'add workcodeid
                       element = New System.Xml.Linq.XElement("workcodeid")
                       If entityItem.Element("workcode") IsNot Nothing AndAlso entityItem.Element("workcode").Element("id") IsNot Nothing Then
                           element.Value = entityItem.Element("workcode").Element("id").Value
                       Else
                           element.Value = String.Empty
                       End If
                       item.Add(element)
                       element = Nothing

                       'add prepaid
                       element = New System.Xml.Linq.XElement("prepaid")
                       If entityItem.Element("prepaid") IsNot Nothing Then
                           element.Value = entityItem.Element("prepaid").Value
                       Else
                           element.Value = String.Empty
                       End If
                       item.Add(element)
                       element = Nothing

                       'add invoicewhentaskcompleted
                       element = New System.Xml.Linq.XElement("invoicewhentaskcompleted")
                       If entityItem.Element("invoicewhentaskcompleted") IsNot Nothing Then
                           element.Value = entityItem.Element("invoicewhentaskcompleted").Value
                       Else
                           element.Value = String.Empty
                       End If
                       item.Add(element)
                       element = Nothing

                       'add donotinvoice
                       element = New System.Xml.Linq.XElement("donotinvoice")
                       If entityItem.Element("donotinvoice") IsNot Nothing Then
                           element.Value = entityItem.Element("donotinvoice").Value
                       Else
                           element.Value = String.Empty
                       End If
                       item.Add(element)
                       element = Nothing

                       'add allowtasklink
                       element = New System.Xml.Linq.XElement("allowtasklink")
                       If entityItem.Element("allowtasklink") IsNot Nothing Then
                           element.Value = entityItem.Element("allowtasklink").Value
                       Else
                           element.Value = String.Empty
                       End If
                       item.Add(element)
                       element = Nothing

                       'add invoiceglaid
                       element = New System.Xml.Linq.XElement("invoiceglaid")
                       If entityItem.Element("invoiceglaid") IsNot Nothing AndAlso entityItem.Element("invoiceglaid").Element("id") IsNot Nothing Then
                           element.Value = entityItem.Element("invoiceglaid").Element("id").Value
                       Else
                           element.Value = String.Empty
                       End If
                       item.Add(element)
                       element = Nothing

                       'add deleted
                       element = New System.Xml.Linq.XElement("deleted")
                       ' CStr of a Boolean gives "True" or "False". xmlToArray converts this text
                       ' back to Boolean through Empty2Nothing.
                       element.Value = CStr(entityItem.Element("action").Value.Trim = "3" OrElse entityItem.Element("action").Value.Trim.ToLower = "delete")
                       item.Add(element)
                       element = Nothing

                       xmlDoc.Add(item)
                   End If
               Next

               ' The batch is produced only when at least one item was added. The
               ' parentbillingamount element is appended after the items, and xmlToArray finds it
               ' regardless of position because it searches with //.
               If xmlDoc.Elements("item") IsNot Nothing AndAlso xmlDoc.Elements("item").Count > 0 Then
                   sXmlFixedFeeItems = New System.Xml.Linq.XElement("root")
                   If elParentBillingAmount IsNot Nothing Then xmlDoc.Add(elParentBillingAmount)   'add parentbillingamount
                   sXmlFixedFeeItems.Add(xmlDoc)
                   _sXmlFixedFeeItems = sXmlFixedFeeItems.ToString
               Else
                   _sXmlFixedFeeItems = String.Empty
               End If

           Catch ex As Exception
               oApiException.CopyError(ex, True)
           Finally
               mCPEx.copyError(oApiException, False)
               oApiException.WriteLogs(False)
               oApiException = Nothing
           End Try
       End Sub

       ''' <summary>
       ''' Finds a stored child item of a parent by any mix of user-defined id, deliverable, amount
       ''' and date. It returns the item id, or an empty string with -10 (not found), -11, or -7 for
       ''' any other reply that is not a valid id. Decimal.MinValue and a Nothing date mean that
       ''' criterion was not given.
       ''' </summary>
       Friend Function getFixedFeeItemId(ByVal sParentFixedFeeId As String, ByVal sUserDefinedId As String, ByVal sDeliverable As String, ByVal dBillingAmount As Decimal, ByVal dtBillngDate As DateTime) As String
           Dim oApiException As ApiException = mCPEx.Clone
           Dim oStackFrame As New StackFrame
           Dim sReturnString As String = String.Empty
           Dim sFixedFeeId As String = String.Empty
           Try
               oApiException.setSource(oStackFrame)
               oStackFrame = Nothing

               _Action = 0

               oApiException.setLogs(CPLogLevelType.Debug, sParentFixedFeeId, "sParentFixedFeeId: ")
               oApiException.setLogs(CPLogLevelType.Debug, sUserDefinedId, "sUserDefinedId: ")
               oApiException.setLogs(CPLogLevelType.Debug, sDeliverable, "sDeliverable: ")
               oApiException.setLogs(CPLogLevelType.Debug, CStr(dBillingAmount), "dBillingAmount: ")
               oApiException.setLogs(CPLogLevelType.Debug, CStr(dtBillngDate), "dtBillngDate: ")

               ' With no parent, or with none of the four criteria, the lookup is skipped. For
               ' example, a call with blank id and deliverable, Decimal.MinValue and a Nothing
               ' date returns "" and records -7.
               If Len(sParentFixedFeeId) = 0 OrElse (Len(sUserDefinedId) = 0 AndAlso Len(sDeliverable) = 0 AndAlso dBillingAmount = Decimal.MinValue AndAlso dtBillngDate = Nothing) Then
                   oApiException.setError(-7, "", False, "")
                   Return sReturnString
               End If

               InitializeGlobalContext()
               validateConnection()
               sReturnString = BusinessServices.Engagement.CheckCommand.GetFixedFeeItemId(New System.Guid(sParentFixedFeeId), sUserDefinedId, sDeliverable, dBillingAmount, dtBillngDate).ReturnString
               If COMUtility.IsValidId(sReturnString, False) = False Then
                   If sReturnString = "-10" Then
                       sReturnString = ""
                       oApiException.setError(-10, "The engagement fixed fee item cannot be found.", False, "")
                   ElseIf sReturnString = "-11" Then
                       sReturnString = ""
                       oApiException.setError(-11, "", False, "")
                   Else
                       sReturnString = ""
                       oApiException.setError(-7, "", False, "")
                   End If
               End If
           Catch ex As Exception
               sReturnString = ""
               oApiException.CopyError(ex, False)
           Finally
               mCPEx.copyError(oApiException, False)
               mCPEx.writeLogs(False)
               oApiException = Nothing
           End Try

           getFixedFeeItemId = sReturnString
       End Function
       ''' <summary>
       ''' Returns the engagement id owning a fixed fee, which Save uses to find and lock the
       ''' parent's engagement. An invalid input id records -7. A reply of "-10", "-11" or any other
       ''' non-id becomes an empty string with the matching error.
       ''' </summary>
       Private Function GetEngagementByFixedFeeId(ByVal sFixedFeeId As String) As String
           Dim oApiException As ApiException = mCPEx.Clone
           Dim oStackFrame As New StackFrame
           Dim sReturnString As String = String.Empty
           Dim sEngagementId As String = String.Empty
           Try
               oApiException.setSource(oStackFrame)
               oStackFrame = Nothing

               _Action = 0

               oApiException.setLogs(CPLogLevelType.Debug, sFixedFeeId, "sFixedFeeId: ")
               If COMUtility.IsValidId(sFixedFeeId, False) = False Then
                   oApiException.setError(-7, "", False, "")
                   Return sReturnString
               End If

               InitializeGlobalContext()
               validateConnection()
               sReturnString = BusinessServices.Engagement.CheckCommand.GetEngagementByFixedFeeId(New System.Guid(sFixedFeeId)).ReturnString
               If COMUtility.IsValidId(sReturnString, False) = False Then
                   If sReturnString = "-10" Then
                       sReturnString = ""
                       oApiException.setError(-10, "The fixed fee does not exist.", False, "")
                   ElseIf sReturnString = "-11" Then
                       sReturnString = ""
                       oApiException.setError(-11, "", False, "")
                   Else
                       sReturnString = ""
                       oApiException.setError(-7, "", False, "")
                   End If
               End If
           Catch ex As Exception
               sReturnString = ""
               oApiException.CopyError(ex, False)
           Finally
               mCPEx.copyError(oApiException, False)
               mCPEx.writeLogs(False)
               oApiException = Nothing
           End Try

           GetEngagementByFixedFeeId = sReturnString
       End Function
       ''' <summary>
       ''' Loads one item's properties from a single-entity XML element. It returns 0 on success,
       ''' and -9 for an invalid fixedfeeid or for any exception, because nRet starts at -9. The
       ''' action is read first because the fixedfeeid fallback below depends on it.
       ''' </summary>
       Friend Function SetPropertiesByXML(ByVal sXML As String, Optional ByVal bNotInitialize As Boolean = True) As Integer

           Dim oApiException As ApiException = mCPEx.Clone
           Dim oStackFrame As New StackFrame
           Dim oFullDoc As System.Xml.Linq.XElement           'temp store xml content
           Dim sFixedFeeId As String = String.Empty
           Dim nRet As Integer = -9 'set initial return value
           Try
               oApiException.setSource(oStackFrame)
               oStackFrame = Nothing

               ' When a /root marker appears after the start, the root tags are stripped so the
               ' parsed element is the entity itself rather than its wrapper.
               If sXML.LastIndexOf("/root") > 0 Then
                   sXML = sXML.Replace("<root>", String.Empty)
                   sXML = sXML.Replace("</root>", String.Empty)
               End If

               oFullDoc = System.Xml.Linq.XElement.Parse(COMUtility.CleanXMLString(sXML))

               'initialize
               If bNotInitialize = False Then
                   initial()
               End If

               'mAction
               If oFullDoc.Element("action") IsNot Nothing Then
                   Dim sTemp As String = String.Empty
                   Dim bflag As Boolean = True
                   sTemp = oFullDoc.Element("action").Value
                   If Not IsNumeric(sTemp) Then
                       bflag = False
                   End If
                   _Action = ConvertAction(sTemp, bflag)
               End If

               'FixedFeeId
               If oFullDoc.Element("fixedfeeid") IsNot Nothing Then
                   sFixedFeeId = oFullDoc.Element("fixedfeeid").Value
                   ' A blank fixedfeeid on an edit or delete keeps this instance's current
                   ' FixedFeeId instead of clearing it.
                   If Trim(sFixedFeeId).Length = 0 Then
                       If _Action = Base.BusinessBase.CPObjectAction.EditObj Or _Action = Base.BusinessBase.CPObjectAction.DeleteObj Then
                           If FixedFeeId IsNot Nothing Then
                               sFixedFeeId = FixedFeeId
                           End If
                       End If
                   End If

                   If sFixedFeeId.Length > 0 Then
                       If COMUtility.IsValidId(sFixedFeeId, False) Then
                           FixedFeeId = sFixedFeeId
                       Else
                           oApiException.setError(-9, "Invalid FixedFeeId.", False, "")
                           nRet = -9
                           Return nRet
                       End If
                   End If
               End If

               'Set properties of the others node
               xmlNodeToEntity(New Xml.XmlDocument().ReadNode(oFullDoc.CreateReader), False)

               'ParentFixedFeeId
               If oFullDoc.Element("parentfixedfee") IsNot Nothing AndAlso oFullDoc.Element("parentfixedfee").Element("id") IsNot Nothing Then
                   ParentFixedFeeId = oFullDoc.Element("parentfixedfee").Element("id").Value
               End If

               '_BypassMetadataCheck 
               If oFullDoc.Element("bypassmetadatacheck") IsNot Nothing Then
                   Dim sTemp As String = String.Empty
                   Dim bflag As Boolean = True
                   sTemp = oFullDoc.Element("bypassmetadatacheck").Value
                   If Not IsNumeric(sTemp) Then
                       bflag = False
                   End If
                   BypassMetadataCheck = BypassMetadataCheckConvert(sTemp, bflag)
               Else
                   BypassMetadataCheck = CPMetadataCheck.No
               End If

               'Set FixedFeeId for edit and delete.
               If _Action = Base.BusinessBase.CPObjectAction.EditObj Or _Action = Base.BusinessBase.CPObjectAction.DeleteObj Then
                   If Len(FixedFeeId) = 0 Then
                       FixedFeeId = sFixedFeeId
                   End If
               End If
               Return 0
           Catch ex As Exception
               oApiException.CopyError(ex, True)
           Finally
               mCPEx.copyError(oApiException, False)
               mCPEx.writeLogs(False)
               oApiException.Dispose()
               oFullDoc = Nothing
           End Try

           Return nRet
       End Function
       ''' <summary>
       ''' Maps numeric codes "1", "2", "3" and "9" to AddObj, EditObj, DeleteObj and Unknown. Text
       ''' is matched, ignoring case, against those enum names, so "editobj" works but "update" does
       ''' not. Anything else records -845 and returns the variable's default zero value.
       ''' </summary>
       Private Function ConvertAction(ByVal oSwitchSetting As Object, ByVal bisInputNumeric As Boolean) As Base.BusinessBase.CPObjectAction
           Dim oApiException As ApiException = mCPEx.Clone
           Dim oStackFrame As New StackFrame
           Dim oCPObjectAction As Base.BusinessBase.CPObjectAction
           Try
               oApiException.setSource(oStackFrame)
               oStackFrame = Nothing

               If bisInputNumeric Then
                   Select Case CStr(oSwitchSetting)
                       Case "1"
                           oCPObjectAction = Base.BusinessBase.CPObjectAction.AddObj
                       Case "2"
                           oCPObjectAction = Base.BusinessBase.CPObjectAction.EditObj
                       Case "3"
                           oCPObjectAction = Base.BusinessBase.CPObjectAction.DeleteObj
                       Case "9"
                           oCPObjectAction = Base.BusinessBase.CPObjectAction.Unknown
                       Case Else
                           oApiException.setError(-845, "[Engagement Fixed Fee Items].", True, "")
                   End Select
               Else
                   Select Case CStr(oSwitchSetting).tolower
                       Case Base.BusinessBase.CPObjectAction.AddObj.toString.tolower
                           oCPObjectAction = Base.BusinessBase.CPObjectAction.AddObj
                       Case Base.BusinessBase.CPObjectAction.EditObj.toString.tolower
                           oCPObjectAction = Base.BusinessBase.CPObjectAction.EditObj
                       Case Base.BusinessBase.CPObjectAction.DeleteObj.toString.tolower
                           oCPObjectAction = Base.BusinessBase.CPObjectAction.DeleteObj
                       Case Base.BusinessBase.CPObjectAction.Unknown.toString.tolower
                           oCPObjectAction = Base.BusinessBase.CPObjectAction.Unknown
                       Case Else
                           oApiException.setError(-845, "[Engagement Fixed Fee Items].", True, "")
                   End Select
               End If
           Catch ex As Exception
               oApiException.CopyError(ex, True)
           Finally
               mCPEx.copyError(oApiException, False)
               mCPEx.writeLogs(False)
               oApiException = Nothing
           End Try

           Return oCPObjectAction
       End Function
       ''' <summary>
       ''' Maps "1" to Yes and "2" to SkipCustomProcedure, or matches text against those enum names
       ''' ignoring case. Every other value, blank included, becomes No, and there is no error path.
       ''' For example "skipcustomprocedure" gives SkipCustomProcedure.
       ''' </summary>
       Private Function BypassMetadataCheckConvert(ByVal oSwitchSetting As Object, ByVal bisInputNumeric As Boolean) As Base.UIBase.CPMetadataCheck
           Dim oCPMetaDataCheck As Base.UIBase.CPMetadataCheck

           If bisInputNumeric Then
               Select Case CStr(oSwitchSetting)
                   Case "1"
                       oCPMetaDataCheck = Base.UIBase.CPMetadataCheck.Yes
                   Case "2"
                       oCPMetaDataCheck = Base.UIBase.CPMetadataCheck.SkipCustomProcedure
                   Case Else
                       oCPMetaDataCheck = Base.UIBase.CPMetadataCheck.No
               End Select
           Else
               Select Case CStr(oSwitchSetting).tolower
                   Case Base.UIBase.CPMetadataCheck.Yes.toString.tolower
                       oCPMetaDataCheck = Base.UIBase.CPMetadataCheck.Yes
                   Case Base.UIBase.CPMetadataCheck.SkipCustomProcedure.toString.tolower
                       oCPMetaDataCheck = Base.UIBase.CPMetadataCheck.SkipCustomProcedure
                   Case Else
                       oCPMetaDataCheck = Base.UIBase.CPMetadataCheck.No
               End Select
           End If

           Return oCPMetaDataCheck

       End Function
#End Region

#Region "Public Interface methods"
       ''' <summary>
       ''' Loads one stored item by id into this instance. Besides the main list fetch, it makes
       ''' separate calls for the parent amount and the used flag. It returns 0 when the item is
       ''' found, -10 when the list is empty, and keeps its starting -9 if an exception occurs
       ''' first.
       ''' </summary>
       Public Function GetById(Optional ByVal sId As String = "") As Integer Implements IApiEngFixedFeeItem.GetById
           Dim oApiException As ApiException = mCPEx.Clone
           oApiException.setSource(New StackFrame)
           Dim nRet As Integer = -9
           Dim oFixedFeeList As CommonServices.Shared.NameValueLists.EngagementsFixedFeeNameValueList
           Try
               mCPEx.setLogs(CPLogLevelType.Debug, sId, "sId:")

               ' VB converts the length text for the comparison. For example "abc" gives "3" > 0,
               ' which is True, and an empty string gives "0" > 0, which is False. Any non-empty
               ' sId therefore replaces FixedFeeId.
               If Trim(CStr(sId.Length)) > 0 Then
                   FixedFeeId = sId
               End If
               If COMUtility.IsValidId(FixedFeeId, False) = False Then
                   nRet = -7
                   oApiException.setError(nRet, FixedFeeId, True, "")
               End If

               InitializeGlobalContext()
               validateConnection()

               'get FeeEntityList
               oFixedFeeList = CommonServices.Shared.NameValueLists.EngagementsFixedFeeNameValueList.GetFixedFeeById(New System.Guid(FixedFeeId), "ffi")

               If oFixedFeeList Is Nothing = False And oFixedFeeList.Count > 0 Then
                   'Engagement
                   Engagement = New Albezo.CommonServices.DataTypes.Identity(oFixedFeeList(0).Value.EngagementId.ToString, oFixedFeeList(0).Value.EngagementName, oFixedFeeList(0).Value.EngagementAltName)
                   FixedFeeId = ValidatedId(oFixedFeeList(0).Value.FixedFeeId.ToString, True, False)

                   'ParentFixedFeeId
                   ParentFixedFeeId = ValidatedId(oFixedFeeList(0).Value.ParentFixedFeeId.ToString, True, False)
                   ' The parent amount comes from a separate CheckCommand lookup, not from the
                   ' item list.
                   ParentBillingAmount = getParentBillingAmount(ParentFixedFeeId)

                   'Billed
                   Billed = DBNull2Nothing(oFixedFeeList(0).Value.Billed)

                   'BillingAmount
                   If DBNull2Nothing(oFixedFeeList(0).Value.BillingAmount) IsNot Nothing Then
                       BillingAmount = oFixedFeeList(0).Value.BillingAmount.Value
                   End If

                   'BillingDate
                   If oFixedFeeList(0).Value.BillingDate.Date <> Nothing Then
                       BillingDate = DBNull2Nothing(oFixedFeeList(0).Value.BillingDate.Date)
                   End If

                   'Deliverable
                   Deliverable = DBNull2Nothing(oFixedFeeList(0).Value.Deliverable)

                   ParentFixedFeeId = ValidatedId(oFixedFeeList(0).Value.ParentFixedFeeId.ToString, True, False)

                   'Prepaid
                   Prepaid = DBNull2Nothing(oFixedFeeList(0).Value.Prepaid)

                   'RevRec
                   If DBNull2Nothing(oFixedFeeList(0).Value.RevRec) IsNot Nothing Then
                       RevRec = oFixedFeeList(0).Value.RevRec.Value
                   End If

                   'UserDefinedFixedFeeId
                   UserDefinedFixedFeeId = DBNull2Nothing(oFixedFeeList(0).Value.UserDefinedfixedFeeID)

                   'WorkLocationGroup
                   WorkLocationGroup.Id = ValidatedId(oFixedFeeList(0).Value.WorkLocationGroupID.ToString, True, False)
                   WorkLocationGroup.Name = DBNull2Nothing(oFixedFeeList(0).Value.WorkLocationGroup)

                   'WorkLocation
                   WorkLocation.Id = ValidatedId(oFixedFeeList(0).Value.WorkLocationID.ToString, True, False)
                   WorkLocation.Name = DBNull2Nothing(oFixedFeeList(0).Value.WorkLocation)

                   'WorkCodeCategory
                   WorkCodeCategory.Id = ValidatedId(oFixedFeeList(0).Value.WorkCodeCategoryId.ToString, True, False)
                   WorkCodeCategory.Name = DBNull2Nothing(oFixedFeeList(0).Value.WorkCodeCategory)

                   'WorkCode
                   WorkCode.Id = ValidatedId(oFixedFeeList(0).Value.WorkCodeId.ToString, True, False)
                   WorkCode.Name = DBNull2Nothing(oFixedFeeList(0).Value.WorkCode)

                   'HasUsed
                   HasUsed = checkFixedFeeItemUsed(FixedFeeId)

                   'CreatedBy
                   If DBNull2Nothing(oFixedFeeList(0).Value.CreatedBy) IsNot Nothing Then
                       CreatedBy = New Signature(ValidatedId(oFixedFeeList(0).Value.CreatedBy.ToString, True, False), oFixedFeeList(0).Value.CreatedByName, oFixedFeeList(0).Value.CreatedByAltName, DBNull2Nothing(oFixedFeeList(0).Value.CreatedOn.Date))
                   End If

                   'UpdatedBy
                   If DBNull2Nothing(oFixedFeeList(0).Value.UpdatedBy) IsNot Nothing Then
                       UpdatedBy = New Signature(ValidatedId(oFixedFeeList(0).Value.UpdatedBy.ToString, True, False), oFixedFeeList(0).Value.UpdatedByName, oFixedFeeList(0).Value.UpdatedByAltName, DBNull2Nothing(oFixedFeeList(0).Value.UpdatedOn.Date))
                   End If

                   'invoice
                   If DBNull2Nothing(oFixedFeeList(0).Value.InvoiceGLAId) IsNot Nothing Then
                       ' The display name of the GL account identity comes from GLACode.
                       InvoiceGLAId = New Identity(oFixedFeeList(0).Value.InvoiceGLAId.ToString, oFixedFeeList(0).Value.GLACode)
                   End If
                   InvoiceWhenTaskCompleted = DBNull2Nothing(oFixedFeeList(0).Value.InvoiceWhenTaskCompleted)
                   DoNotInvoice = DBNull2Nothing(oFixedFeeList(0).Value.DoNotInvoice)
                   AllowTaskLink = DBNull2Nothing(oFixedFeeList(0).Value.AllowTaskLink)

                   ' A loaded item is a stored item, so Deleted is cleared even if an earlier call
                   ' had set it.
                   Deleted = False

                   nRet = 0
               Else
                   nRet = -10
                   oApiException.setError(nRet, "This Fixed Fee does not exist or is not a scheduled item.", False, "")
               End If

           Catch ex As Exception
               oApiException.CopyError(ex, True)
           Finally
               mCPEx.copyError(oApiException, False)
               oApiException.WriteLogs(False)
               oApiException = Nothing
           End Try
           Return nRet
       End Function
       ''' <summary>
       ''' Returns the child items of a parent fixed fee as batch XML, the same shape Save accepts,
       ''' so a caller can edit the result and send it back. Empty or failed reads return an empty
       ''' string, with -9 or -10 recorded.
       ''' </summary>
       Public Function GetByParentFixedFeeId(ByVal sFixedFeeId As String) As String Implements IApiEngFixedFeeItem.GetByParentFixedFeeId
           Dim oApiException As ApiException = mCPEx.Clone
           oApiException.setSource(New StackFrame)
           Dim ds As New DataSet
           Dim _objectAdapter As New ObjectAdapter
           Dim arglist As Object = Nothing
           Dim sReturnString As String = String.Empty
           Try
               mCPEx.setLogs(CPLogLevelType.Debug, sFixedFeeId, "sFixedFeeId:")
               If COMUtility.IsValidId(sFixedFeeId, False) = False Then
                   oApiException.setError(-7, "[sFixedFeeId]", True, "")
               End If
               InitializeGlobalContext()
               validateConnection()

               Dim oFixedFeeItemList As CommonServices.Shared.NameValueLists.EngagementsFixedFeeNameValueList = CommonServices.Shared.NameValueLists.EngagementsFixedFeeNameValueList.GetByParentFixedFeeId(New System.Guid(sFixedFeeId))
               arglist = (From item In oFixedFeeItemList
                           Select item.Value.FixedFeeId,
                                  item.Value.BillingDate,
                                  item.Value.BillingAmount,
                                  item.Value.Deliverable,
                                  item.Value.Billed,
                                  item.Value.UserDefinedfixedFeeID,
                                  item.Value.WorkLocationGroupID,
                                  item.Value.WorkLocationID,
                                  item.Value.WorkCodeCategoryId,
                                  item.Value.WorkCodeId,
                                  item.Value.Prepaid,
                                  item.Value.InvoiceGLAId,
                                  item.Value.InvoiceWhenTaskCompleted,
                                  item.Value.DoNotInvoice,
                                  item.Value.AllowTaskLink).ToList
               _objectAdapter.Fill(ds, arglist)

               If ds Is Nothing Then
                   oApiException.setError(-9, "[GetByEngagementId]", False, "")
               ElseIf ds.Tables.Count > 0 And ds.Tables(0).Rows.Count < 1 Then
                   oApiException.setError(-10, "[GetByEngagementId]", False, "")
               Else
                   ' The header fields must be set before toXML runs, because toXML reads
                   ' _ParentFixedFeeId and _ParentBillingAmount when it builds the header.
                   _ParentBillingAmount = getParentBillingAmount(sFixedFeeId)
                   _ParentFixedFeeId = sFixedFeeId
                   sReturnString = toXML(ds)
               End If
           Catch ex As Exception
               sReturnString = ""
               oApiException.CopyError(ex, True)
           Finally
               mCPEx.copyError(oApiException, False)
               oApiException.WriteLogs(False)
               oApiException = Nothing
           End Try
           Return sReturnString
       End Function

       ''' <summary>
       ''' One template item defines the element set and order. toXML clones it per row, xmlToArray
       ''' requires every child of it, and GetXMLStructure hands it to callers as the expected
       ''' input.
       ''' </summary>
       Private _FixedFeeItemXMLTemplate As String = "<root><engfixedfeeitem><parentfixedfeeid/><parentbillingamount/><item><fixedfeeid/><billingdate/><billingamount/><deliverable/><billed/><userdefinedfixedfeeid/><worklocationgroupid/><worklocationid/><workcodecategoryid/><workcodeid/><prepaid/><invoicewhentaskcompleted/><donotinvoice/><invoiceglaid/><allowtasklink/><deleted/></item></engfixedfeeitem></root>"
       ''' <summary>
       ''' Get the XML template of the engagement fixed fee items.
       ''' </summary>
       Public Function GetXMLStructure() As String Implements IApiEngFixedFeeItem.GetXMLStructure
           ' The returned template is the input shape Save expects: a parentfixedfeeid header, a
           ' parentbillingamount header, and one item element per row.
           _mAction = 0
           Return _FixedFeeItemXMLTemplate
       End Function

       ''' <summary>
       ''' Applies the save list to the parent entity's schedule collection. Rows without an id
       ''' become new children, rows marked deleted are removed, and every other row is copied field
       ''' by field onto the matching child. validateAll must already have filled the save-list
       ''' field.
       ''' </summary>
       Private Sub PopulateFixedFeeItems(ByRef oFixedFee As BusinessServices.Engagement.FixedFeeEntity)
           Dim oStackFrame As New StackFrame
           Dim oApiException As ApiException = mCPEx.Clone()
           Dim i As Integer
           Dim sNewFixedFeeID As String = String.Empty
           Dim oFixedFeeScheldule As BusinessServices.Engagement.FixedFeeScheduleEntity = Nothing
           Dim isNew As Boolean = False
           Try
               oApiException.setSource(oStackFrame)
               oStackFrame = Nothing

               If oFixedFee IsNot Nothing Then

                   For i = 0 To arrApiEngFixedFeeItemForSave.Length - 1
                       isNew = False
                       ' A blank id means a new item: it gets a fresh GUID, and CreatedBy comes
                       ' from _CreatedBy, which Save fills before this runs.
                       If Trim(arrApiEngFixedFeeItemForSave(i).FixedFeeId).Length = 0 Then

                           'Add FixedFeeScheldule into FixedFeeScheldules node of DataPortal.
                           sNewFixedFeeID = System.Guid.NewGuid.ToString
                           oFixedFeeScheldule = oFixedFee.FixedFeeScheldules.NewItem
                           oFixedFeeScheldule.FixedFeeID = New System.Guid(sNewFixedFeeID)
                           oFixedFeeScheldule.CreatedBy = New CommonServices.BO.DataTypes.IdentityField(Of System.Guid)(New System.Guid(_CreatedBy.ActionPerson.Id))
                           isNew = True
                       Else
                           'Update FixedFeeScheldule in FixedFeeScheldules node of DataPortal.
                           If oFixedFee.FixedFeeScheldules IsNot Nothing Then
                               oFixedFeeScheldule = oFixedFee.FixedFeeScheldules.FindFixedFeeScheduleItem(New System.Guid(arrApiEngFixedFeeItemForSave(i).FixedFeeId))
                           End If
                       End If

                       If oFixedFeeScheldule IsNot Nothing Then
                           ' Deleted rows are removed from the collection, so the next save of the
                           ' entity list drops them.
                           If arrApiEngFixedFeeItemForSave(i).Deleted = True Then
                               oFixedFee.FixedFeeScheldules.Remove(oFixedFeeScheldule)
                           Else
                               With oFixedFeeScheldule
                                   'Set _ExternalClient for all ability control for DataPortal.
                                   .ExternalClient = True
                                   'Set MetaDataCheck
                                   .SetMetaDataCheck(CommonServices.BO.CPMetadataCheck.CheckAll)


                                   'Billed 
                                   .Billed = arrApiEngFixedFeeItemForSave(i).Billed


                                   'Billing amount.
                                   If arrApiEngFixedFeeItemForSave(i).BillingAmount <> Decimal.MinValue Then
                                       ' Decimal.MinValue acts as "not given", so the stored
                                       ' amount is kept.
                                       .BillingAmount = arrApiEngFixedFeeItemForSave(i).BillingAmount
                                   End If

                                   'Billing date.
                                   If arrApiEngFixedFeeItemForSave(i).BillingDate <> Nothing Then
                                       ' A Nothing date acts as "not given", so the stored date is
                                       ' kept.
                                       .BillingDate = arrApiEngFixedFeeItemForSave(i).BillingDate
                                   End If

                                   'Deliverable
                                   .Deliverable = arrApiEngFixedFeeItemForSave(i).Deliverable

                                   'Prepaid
                                   .Prepaid = arrApiEngFixedFeeItemForSave(i).Prepaid

                                   'UserDefinedFixedFeeid
                                   .UserDefinedFixedFeeID = arrApiEngFixedFeeItemForSave(i).UserDefinedFixedFeeid

                                   'ParentFixedFeeId
                                   If Not String.IsNullOrEmpty(arrApiEngFixedFeeItemForSave(i).ParentFixedFeeId) Then
                                       .ParentFixedFeeId = New CommonServices.BO.DataTypes.IdentityField(Of System.Guid)(New System.Guid(arrApiEngFixedFeeItemForSave(i).ParentFixedFeeId))
                                   End If


                                   'WorkCodeCategory.
                                   If Not String.IsNullOrEmpty(arrApiEngFixedFeeItemForSave(i).WorkCodeCategory.Id) Then
                                       .WorkCodeCategoryID = New CommonServices.BO.DataTypes.IdentityField(Of System.Guid)(New System.Guid(arrApiEngFixedFeeItemForSave(i).WorkCodeCategory.Id))
                                   End If


                                   'WorkCode
                                   If Not String.IsNullOrEmpty(arrApiEngFixedFeeItemForSave(i).WorkCode.Id) Then
                                       .WorkCodeID = New CommonServices.BO.DataTypes.IdentityField(Of System.Guid)(New System.Guid(arrApiEngFixedFeeItemForSave(i).WorkCode.Id))
                                   End If

                                   'WorkLocationGroup
                                   If Not String.IsNullOrEmpty(arrApiEngFixedFeeItemForSave(i).WorkLocationGroup.Id) Then
                                       .WorkLocationGroupId = New CommonServices.BO.DataTypes.IdentityField(Of System.Guid)(New System.Guid(arrApiEngFixedFeeItemForSave(i).WorkLocationGroup.Id))
                                   End If

                                   'WorkLocation 
                                   If Not String.IsNullOrEmpty(arrApiEngFixedFeeItemForSave(i).WorkLocation.Id) Then
                                       .WorkLocationId = New CommonServices.BO.DataTypes.IdentityField(Of System.Guid)(New System.Guid(arrApiEngFixedFeeItemForSave(i).WorkLocation.Id))
                                   End If

                                   'Invoicing.
                                   If isNew Then
                                       ' For a new item, the requested DoNotInvoice is used only
                                       ' when the parent's DoNotInvoice is True. Otherwise the new
                                       ' item is set to True. Existing items keep their stored
                                       ' value.
                                       If oFixedFee.DoNotInvoice Then
                                           .DoNotInvoice = arrApiEngFixedFeeItemForSave(i).DoNotInvoice
                                       Else
                                           .DoNotInvoice = True
                                       End If
                                   End If

                                   ' When the item is not invoiced, the invoice fields are left
                                   ' untouched and a warning is recorded instead.
                                   If .DoNotInvoice Then
                                       oApiException.setWarnings("InvoiceWhenTaskCompleted and InvoiceGLAId fields can not be set when DoNotInvoice is True")
                                   Else
                                       .InvoiceWhenTaskCompleted = arrApiEngFixedFeeItemForSave(i).InvoiceWhenTaskCompleted
                                       ' Only a non-empty GL account id is written. The Guid.Empty
                                       ' text that xmlToArray uses for a blank value passes this
                                       ' test and is written.
                                       If Not String.IsNullOrEmpty(arrApiEngFixedFeeItemForSave(i).InvoiceGLAId.Id) Then
                                           .InvoiceGLAId = New CommonServices.BO.DataTypes.IdentityField(Of System.Nullable(Of System.Guid))(New System.Nullable(Of System.Guid)(New System.Guid(arrApiEngFixedFeeItemForSave(i).InvoiceGLAId.Id)))
                                       End If
                                   End If

                                   .AllowTaskLink = arrApiEngFixedFeeItemForSave(i).AllowTaskLink

                               End With
                           End If
                       End If
                   Next
               End If
           Catch ex As Exception
               oApiException.CopyError(ex, True)
           Finally
               mCPEx.copyError(oApiException, False)
               oApiException.WriteLogs(False)
               oApiException = Nothing
           End Try
       End Sub

       ''' <summary>
       ''' Runs the batch pipeline: parse, resolve the engagement and lock it, load the parent and
       ''' its stored items, validate, apply and save. It returns 0 on a successful save, otherwise
       ''' the last code set (-7, -9, -10, -832, -14 or -1). The engagement lock is released in
       ''' Finally.
       ''' </summary>
       Public Function Save(ByVal sXmlFixedFeeItems As String) As Integer Implements IApiEngFixedFeeItem.Save
           Dim oApiException As ApiException = mCPEx.Clone
           oApiException.setSource(New StackFrame)
           Dim arrApiEngFixedFeeItemForSave() As ApiEngFixedFeeItem
           Dim arrApiExistingEngFixedFeeItems() As ApiEngFixedFeeItem = Nothing
           Dim nRet As Integer = -1
           Dim oFeeEntityList As BusinessServices.Engagement.FixedFeeEntityList = Nothing
           Dim oFFEntity As BusinessServices.Engagement.FixedFeeEntity = Nothing
           Dim oScheduleItemList As BusinessServices.Engagement.FixedFeeScheduleEntityList = Nothing
           Dim oApiEngagement As ApiEngagement = Nothing
           Dim sLockPerson As String = String.Empty
           Dim sEngagementId As String = String.Empty
           Try
               mCPEx.setLogs(CPLogLevelType.Debug, sXmlFixedFeeItems, "sXmlFixedFeeItems:")
               ' Blank input records -7; nRet keeps the last code set for the return value.
               If Trim(sXmlFixedFeeItems).Length = 0 Then
                   nRet = -7
                   oApiException.setError(nRet, "[sXmlFixedFeeItems]", True, "")
               End If
               InitializeGlobalContext()
               validateConnection()

               'set _createdby and _UpdatedBy
               If _CreatedBy IsNot Nothing Then
                   ' A missing signature, or one with an invalid person id, falls back to the
                   ' connection's user, and both signatures are dated Today. _CreatedBy is what
                   ' PopulateFixedFeeItems stamps on new items.
                   If COMUtility.IsValidId(_CreatedBy.ActionPerson.Id, False) = False Then
                       _CreatedBy = New Signature(mCPCon.AlbezoUserId)
                   End If
               Else
                   _CreatedBy = New Signature(mCPCon.AlbezoUserId)
               End If
               _CreatedBy.ActionDate = Today

               If _UpdatedBy IsNot Nothing Then
                   If COMUtility.IsValidId(_UpdatedBy.ActionPerson.Id, False) = False Then
                       _UpdatedBy = New Signature(mCPCon.AlbezoUserId)
                   End If
               Else
                   _UpdatedBy = New Signature(mCPCon.AlbezoUserId)
               End If
               _UpdatedBy.ActionDate = Today

               'transfer xml to array
               arrApiEngFixedFeeItemForSave = xmlToArray(sXmlFixedFeeItems)

               ' Besides the item array, xmlToArray also fills _ParentFixedFeeId and
               ' ParentBillingAmount from the batch header, which the steps below rely on.
               If arrApiEngFixedFeeItemForSave Is Nothing Then
                   nRet = -9
                   oApiException.setError(nRet, "Failed to convert xml to array.", True, "")
               End If

               'Retrieve parent engagement id by FixedFeeId
               If COMUtility.IsValidId(_ParentFixedFeeId, False) = False Then
                   nRet = -7
                   oApiException.setError(nRet, "[<parentfixedfeeId />]", True, "")
               End If

               ' The engagement is found from the parent fixed fee, so the batch never names an
               ' engagement directly.
               sEngagementId = GetEngagementByFixedFeeId(_ParentFixedFeeId)
               If COMUtility.IsValidId(sEngagementId, False) = False Then
                   nRet = -7
                   oApiException.setError(nRet, "", True, "")
               Else
                   Engagement.Id = sEngagementId
               End If


               'Lock Engagement and check return code. 
               oApiEngagement = New ApiEngagement
               oApiEngagement.CPConnection = mCPCon
               ' LockEngagement returns the name of whoever holds the lock. A non-empty name other
               ' than the current login user records -832.
               sLockPerson = oApiEngagement.LockEngagement(Engagement.Id, True)

               If Trim(sLockPerson).Length > 0 Then
                   If sLockPerson <> mCPCon.LoginUser.Name Then
                       nRet = -832
                       oApiException.setError(nRet, "[" & sLockPerson & "]", True, "")
                   End If
               End If


               ' All fixed fees of the engagement are loaded, and the parent is located inside
               ' this list. Saving the list later persists the parent and its children together.
               oFeeEntityList = BusinessServices.Engagement.FixedFeeEntityList.GetFixedFees(New System.Guid(Engagement.Id))


               If oFeeEntityList Is Nothing Or oFeeEntityList.Count < 1 Then
                   nRet = -10
                   oApiException.setError(nRet, "The parent fixed fee does not exist.", True, "")
               End If

               oFFEntity = oFeeEntityList.FindFixedFeeItem(New System.Guid(ValidatedId(_ParentFixedFeeId, False, False)))

               If oFFEntity Is Nothing Then
                   nRet = -10
                   oApiException.setError(nRet, "The parent fixed fee does not exist.", True, "")
               Else
                   'ParentFFeEntity exists. 
                   _CustomerId = oFFEntity.CustomerId.ToString
                   ' The parent's date becomes the lower bound that validateFFItem applies. The
                   ' amount copied here is replaced by validateAll's recomputed total.
                   _ParentBillingDate = oFFEntity.BillingDate
                   _ParentBillingAmount = oFFEntity.BillingAmount
                   Engagement.Id = oFFEntity.EngagementID.ToString
               End If

               'Get ApiFixedFeeSchedule
               oScheduleItemList = oFeeEntityList.FindFixedFeeScheduleList(New System.Guid(_ParentFixedFeeId))

               ' A parent with no stored items leaves the originals Nothing, so validateAll runs
               ' in add mode and every row must be new.
               If oScheduleItemList Is Nothing Or oScheduleItemList.Count < 1 Then
                   oApiException.setLogs(CPLogLevelType.Information, _ParentFixedFeeId, "This Fixed Fee does not exist or is not a scheduled item:")
               Else
                   arrApiExistingEngFixedFeeItems = getFixedFeeItemObjects(oScheduleItemList)
               End If

               'validate all applied fields
               If validateAll(arrApiEngFixedFeeItemForSave, arrApiExistingEngFixedFeeItems) = False Then
                   nRet = -14
                   oApiException.setError(nRet, "Validation failed.", True, "")
               End If

               'Populate FixedFeeItems into ApiElement.
               oFFEntity.BillingAmount = Me.ParentBillingAmount
               ' The parent's amount is set to the total validateAll computed, for example 450,
               ' before the children are applied. The parent and its children are then saved
               ' together.
               PopulateFixedFeeItems(oFFEntity)

               'Save the fixed fee item data in the database
               If oFeeEntityList IsNot Nothing Then
                   ' The list is saved only when it reports IsSavable. A failure inside the save
                   ' is recorded without leaving the method, so the lock is still released.
                   If oFeeEntityList.IsSavable Then
                       Try
                           oFeeEntityList.Save()
                           nRet = 0
                           mCPEx.SetLogs(CPLogLevelType.Information, "Successfully update engagement fixed fee items.", "")
                       Catch ex As Exception
                           oApiException.CopyError(ex, True)
                       End Try
                   Else
                       nRet = -1
                       Dim sBuilder As New System.Text.StringBuilder
                       sBuilder.AppendFormat("Update engagement Fixed Fee items failed")
                       oApiException.setError(nRet, sBuilder.ToString, False, "")
                   End If
               End If

           Catch ex As Exception
               oApiException.CopyError(ex, True)
           Finally
               If oApiEngagement IsNot Nothing Then
                   ' The lock is released whenever the ApiEngagement object was created, including
                   ' after earlier failures.
                   sLockPerson = oApiEngagement.LockEngagement(Engagement.Id, False)
                   oApiEngagement = Nothing
               End If
               mCPEx.copyError(oApiException, False)
               oApiException.WriteLogs(False)
               oApiException = Nothing
           End Try

           Return nRet
       End Function

#End Region

       ''' <summary>
       ''' After deserialization, missing signatures become empty Signature objects and missing
       ''' strings become empty strings. Later code that reads .Length or the signature members then
       ''' sees empty values instead of Nothing.
       ''' </summary>
       <System.Runtime.Serialization.OnDeserialized()> _
       Private Sub OnDeserialized(ByVal context As System.Runtime.Serialization.StreamingContext)
           If Me._CreatedBy Is Nothing Then
               Me._CreatedBy = New Albezo.CommonServices.DataTypes.Signature()
           End If

           If Me._UpdatedBy Is Nothing Then
               Me._UpdatedBy = New Albezo.CommonServices.DataTypes.Signature()
           End If

           If Me.Deliverable Is Nothing Then
               Me.Deliverable = String.Empty
           End If

           If Me.FixedFeeId Is Nothing Then
               Me.FixedFeeId = String.Empty
           End If

           If Me.ParentFixedFeeId Is Nothing Then
               Me.ParentFixedFeeId = String.Empty
           End If

           If Me.UserDefinedFixedFeeId Is Nothing Then
               Me.UserDefinedFixedFeeId = String.Empty
           End If

       End Sub


#Region "Properties"

       ''' <summary>
       ''' Private and kept in mCPVars. xmlToArray, validateAll and GetById write it, and Save
       ''' copies it onto the parent entity.
       ''' </summary>
       Private Property ParentBillingAmount() As Decimal Implements Base.BusinessBase.IEngFixedFeeItemBase.ParentBillingAmount
           Get
               Return CDec(mCPVars.GetProperty("ParentBillingAmount"))
           End Get
           Set(ByVal value As Decimal)
               mCPVars.SetProperty("ParentBillingAmount", DbType.Decimal, value, "", "", False)
           End Set
       End Property

       Public Property CreatedBy() As Signature Implements Base.BusinessBase.IEngFixedFeeItemBase.CreatedBy
           Get
               Return _CreatedBy
           End Get
           Set(ByVal Value As Signature)
               _CreatedBy = Value
           End Set
       End Property

       ''' <summary>
       ''' A plain field, not an mCPVars entry, so the metadata validation of the store never sees
       ''' it.
       ''' </summary>
       Public Property Deleted() As Boolean Implements Base.BusinessBase.IEngFixedFeeItemBase.Deleted
           Get
               Return _Deleted
           End Get
           Set(ByVal Value As Boolean)
               _Deleted = Value
           End Set
       End Property

       Public ReadOnly Property Entity() As CPEntity Implements Base.BusinessBase.IEngFixedFeeItemBase.Entity
           Get
               Return _Entity
           End Get
       End Property

       Public ReadOnly Property mVersion() As String Implements Base.BusinessBase.IEngFixedFeeItemBase.mVersion
           Get
               Return _mVersion
           End Get
       End Property

       Public Property UpdatedBy() As Signature Implements Base.BusinessBase.IEngFixedFeeItemBase.UpdatedBy
           Get
               Return _UpdatedBy
           End Get
           Set(ByVal Value As Signature)
               _UpdatedBy = Value
           End Set
       End Property

       ''' <summary>
       ''' A plain field rather than an mCPVars entry, so it is not part of the values sent to
       ''' metadata validation.
       ''' </summary>
       Public Property BypassMetadataCheck() As Base.UIBase.CPMetadataCheck Implements Base.BusinessBase.IEngFixedFeeItemBase.BypassMetadataCheck
           Get
               Return _BypassMetadataCheck
           End Get
           Set(ByVal Value As Base.UIBase.CPMetadataCheck)
               _BypassMetadataCheck = Value
           End Set
       End Property

       Public Property Engagement() As Identity Implements Base.BusinessBase.IEngFixedFeeItemBase.Engagement
           Get
               Return CType(mCPVars.GetProperty("Engagement"), Identity)
           End Get
           Set(ByVal value As Identity)
               mCPVars.SetProperty("Engagement", value, "", "")
           End Set
       End Property

       ''' <summary>
       ''' Stored in mCPVars. validateAll matches stored items on this value with an exact string
       ''' compare, and an empty value means a new item.
       ''' </summary>
       Public Property FixedFeeId() As String Implements Base.BusinessBase.IEngFixedFeeItemBase.FixedFeeId
           Get
               Return CStr(mCPVars.GetProperty("FixedFeeId"))
           End Get
           Set(ByVal value As String)
               mCPVars.SetProperty("FixedFeeId", DbType.String, value, "", "", False)
           End Set
       End Property

       ''' <summary>
       ''' The key ApiEngagement matches this child against, in lower case like the XML ids it reads.
       ''' </summary>
       Friend ReadOnly Property Id() As String
           Get
               Return LCase(FixedFeeId)
           End Get
       End Property

       Public Property Billed() As Boolean Implements Base.BusinessBase.IEngFixedFeeItemBase.Billed
           Get
               Return CBool(mCPVars.GetProperty("Billed"))
           End Get
           Set(ByVal value As Boolean)
               mCPVars.SetProperty("Billed", DbType.Boolean, value, "", "", False)
           End Set
       End Property

       Public Property BillingAmount() As Decimal Implements Base.BusinessBase.IEngFixedFeeItemBase.BillingAmount
           Get
               Return CDec(mCPVars.GetProperty("BillingAmount"))
           End Get
           Set(ByVal value As Decimal)
               mCPVars.SetProperty("BillingAmount", DbType.Decimal, value, "", "", False)
           End Set
       End Property

       ''' <summary>
       ''' validateFFItem reads the ValueAssigned flag stored for this key and returns -817 when it
       ''' is False.
       ''' </summary>
       Public Property BillingDate() As DateTime Implements Base.BusinessBase.IEngFixedFeeItemBase.BillingDate
           Get
               Return CDate(mCPVars.GetProperty("BillingDate"))
           End Get
           Set(ByVal value As DateTime)
               mCPVars.SetProperty("BillingDate", DbType.DateTime, value, "", "", False)
           End Set
       End Property

       Public Property Deliverable() As String Implements Base.BusinessBase.IEngFixedFeeItemBase.Deliverable
           Get
               Return CStr(mCPVars.GetProperty("Deliverable"))
           End Get
           Set(ByVal value As String)
               mCPVars.SetProperty("Deliverable", DbType.String, value, "", "", False)
           End Set
       End Property

       Public Property HasUsed() As Boolean Implements Base.BusinessBase.IEngFixedFeeItemBase.HasUsed
           Get
               Return CBool(mCPVars.GetProperty("HasUsed"))
           End Get
           Set(ByVal value As Boolean)
               mCPVars.SetProperty("HasUsed", DbType.Boolean, value, "", "", False)
           End Set
       End Property

       Public Property ParentFixedFeeId() As String Implements Base.BusinessBase.IEngFixedFeeItemBase.ParentFixedFeeId
           Get
               Return CStr(mCPVars.GetProperty("ParentFixedFeeId"))
           End Get
           Set(ByVal value As String)
               mCPVars.SetProperty("ParentFixedFeeId", DbType.String, value, "", "", False)
           End Set
       End Property

       Public Property Prepaid() As Boolean Implements Base.BusinessBase.IEngFixedFeeItemBase.Prepaid
           Get
               Return CBool(mCPVars.GetProperty("Prepaid"))
           End Get
           Set(ByVal value As Boolean)
               mCPVars.SetProperty("Prepaid", DbType.Boolean, value, "", "", False)
           End Set
       End Property

       Public Property UserDefinedFixedFeeId() As String Implements Base.BusinessBase.IEngFixedFeeItemBase.UserDefinedFixedFeeId
           Get
               Return CStr(mCPVars.GetProperty("UserDefinedFixedFeeId"))
           End Get
           Set(ByVal value As String)
               mCPVars.SetProperty("UserDefinedFixedFeeId", DbType.String, value, "", "", False)
           End Set
       End Property

       Public Property WorkCode() As Identity Implements Base.BusinessBase.IEngFixedFeeItemBase.WorkCode
           Get
               Return CType(mCPVars.GetProperty("WorkCode"), Identity)
           End Get
           Set(ByVal value As Identity)
               mCPVars.SetProperty("WorkCode", value, "", "")
           End Set
       End Property

       Public Property WorkCodeCategory() As Identity Implements Base.BusinessBase.IEngFixedFeeItemBase.WorkCodeCategory
           Get
               Return CType(mCPVars.GetProperty("WorkCodeCategory"), Identity)
           End Get
           Set(ByVal value As Identity)
               mCPVars.SetProperty("WorkCodeCategory", value, "", "")
           End Set
       End Property

       Public Property WorkLocation() As Identity Implements Base.BusinessBase.IEngFixedFeeItemBase.WorkLocation
           Get
               Return CType(mCPVars.GetProperty("WorkLocation"), Identity)
           End Get
           Set(ByVal value As Identity)
               mCPVars.SetProperty("WorkLocation", value, "", "")
           End Set
       End Property

       Public Property WorkLocationGroup() As Identity Implements Base.BusinessBase.IEngFixedFeeItemBase.WorkLocationGroup
           Get
               Return CType(mCPVars.GetProperty("WorkLocationGroup"), Identity)
           End Get
           Set(ByVal value As Identity)
               mCPVars.SetProperty("WorkLocationGroup", value, "", "")
           End Set
       End Property

       Public Property RevRec() As Decimal Implements Base.BusinessBase.IEngFixedFeeItemBase.RevRec
           Get
               Return CDec(mCPVars.GetProperty("RevRec"))
           End Get
           Set(ByVal value As Decimal)
               mCPVars.SetProperty("RevRec", DbType.Decimal, value, "", "", False)
           End Set
       End Property

       Public Property InvoiceWhenTaskCompleted() As Boolean Implements Base.BusinessBase.IEngFixedFeeItemBase.InvoiceWhenTaskCompleted
           Get
               Return CBool(mCPVars.GetProperty("InvoiceWhenTaskCompleted"))
           End Get
           Set(ByVal value As Boolean)
               mCPVars.SetProperty("InvoiceWhenTaskCompleted", DbType.Boolean, value, "", "", False)
           End Set
       End Property

       ''' <summary>
       ''' Set to an Identity in initial, so .Id is readable before any value arrives. xmlToArray
       ''' replaces a blank id with Guid.Empty's text.
       ''' </summary>
       Public Property InvoiceGLAId() As Identity Implements Base.BusinessBase.IEngFixedFeeItemBase.InvoiceGLAId
           Get
               Return CType(mCPVars.GetProperty("InvoiceGLAId"), Identity)
           End Get
           Set(ByVal value As Identity)
               mCPVars.SetProperty("InvoiceGLAId", value, "", "")
           End Set
       End Property

       Public Property DoNotInvoice() As Boolean Implements Base.BusinessBase.IEngFixedFeeItemBase.DoNotInvoice
           Get
               Return CBool(mCPVars.GetProperty("DoNotInvoice"))
           End Get
           Set(ByVal value As Boolean)
               mCPVars.SetProperty("DoNotInvoice", DbType.Boolean, value, "", "", False)
           End Set
       End Property

       Public Property AllowTaskLink() As Boolean Implements Base.BusinessBase.IEngFixedFeeItemBase.AllowTaskLink
           Get
               Return CBool(mCPVars.GetProperty("AllowTaskLink"))
           End Get
           Set(ByVal value As Boolean)
               mCPVars.SetProperty("AllowTaskLink", DbType.Boolean, value, "", "", False)
           End Set
       End Property
#End Region

   End Class
