' Serializes an engagement's billing rate history, fixed fees and fixed fee items from in-memory
' lists into XML rows under matching container elements of an engagement document. Each of the
' three methods reads one list from the passed engagement and builds one child element per entry,
' with a fixed sequence of value and identity subelements, and tags every row with the Add action.
' Billing rate history rows copy their billingrateindex from engagementbillingrate rows already in
' the same document, so those rates must be written first for the indexes to be filled. Each
' method catches its own errors, records them on the shared exception object and logs them rather
' than rethrowing, so failures reach the caller only through that object.
#Region " Imports "

Imports System.Data.SqlClient
Imports Csla
Imports Albezo.Base.UIBase
Imports Albezo.GLCompanies.Base
Imports Albezo.Billing.Base
Imports Albezo.Billing.BusinessServices
Imports Albezo.Timesheets.BusinessServices
Imports Albezo.Projects.BusinessServices

#End Region

Partial Public Class ApiEngagement
    Inherits APIEntityBase
    Implements Base.BusinessBase.IEngagementBase

#Region " Private methods "

#Region " XmlNode Methods "

#Region " Get XmlNodes (from an XmlDoc) "

    ''' <summary>
    ''' Appends one engagementbillingratehistory element per entry of
    ''' oEngagement.EngBillingRatesHistory under engagement/engagementbillingrateshistory in xmlDoc.
    ''' oEngagement is only read here, never reassigned. A Nothing or empty list adds no rows and
    ''' leaves the container as it was.
    ''' </summary>
    Private Sub GetBillingRateHistoryNodes(ByVal xmlDoc As XElement, ByRef oEngagement As ApiEngagement)
        Dim xmlChild As XElement
        Dim xmlValue As XElement
        Dim xmlParent As XElement
        Dim xmlParentBillingRate As XElement
        Dim index As Integer
        Dim data As List(Of ApiEngBillingRateHistory)
        ' A clone of the instance exception object gathers this method's logs and errors, so they
        ' can be merged back into Me.mCPEx exactly once in Finally, on the success path and the
        ' failure path alike.
        Dim mCPEx As ApiException = Me.mCPEx.Clone
        Dim strRateId As String = String.Empty
        mCPEx.SetSource(New StackFrame)

        ' Everything after SetLogs runs inside the Try, so a failure on any entry ends the loop
        ' there instead of propagating to the caller.
        Try
            mCPEx.SetLogs(CPLogLevelType.ApiDetail, "Load billing rate history collection.", "[GetBillingRateHistoryNodes]")


            ' Both containers are fetched once before the loop. The rates container is only read,
            ' to resolve indexes, and all new rows go into the history container.
            xmlParent = xmlDoc.Element("engagement").Element("engagementbillingrateshistory")
            xmlParentBillingRate = xmlDoc.Element("engagement").Element("engagementbillingrates")
            data = New List(Of ApiEngBillingRateHistory)
            ' The engagement's own list is enumerated directly. The order of the rows in the
            ' output therefore follows the order of entries in EngBillingRatesHistory.
            data = oEngagement.EngBillingRatesHistory
            If data IsNot Nothing Then
                If data.Count > 0 Then
                    For Each oBilllingRateHistory As ApiEngBillingRateHistory In data
                        ' The rate id is validated once per entry and reused both for the index
                        ' lookup and for the billingrateid element further down, so the two always
                        ' carry the same string.
                        xmlChild = New XElement("engagementbillingratehistory")
                        ' Added this for defect # 3866
                        strRateId = COMUtility.ValidatedId(oBilllingRateHistory.BillingRateId, False, False)

                        ' billingrateindex is copied from the engagementbillingrate row whose
                        ' billingrateid text equals the validated id. For example, an entry whose
                        ' id validates to "42" picks up index "3" from a rate row that holds
                        ' billingrateid "42" and billingrateindex "3".
                        xmlValue = New XElement("billingrateindex")
                        If xmlParentBillingRate IsNot Nothing Then

                            ' FirstOrDefault takes the first match in document order, so when
                            ' several rate rows share an id, the earliest one supplies the index.
                            Dim xmlIndexChild As XElement = xmlParentBillingRate.Elements("engagementbillingrate").FirstOrDefault(Function(element) element.Element("billingrateid").Value = strRateId)

                            If xmlIndexChild Is Nothing Then
                                ' No matching rate row means the index element is still written,
                                ' but empty, so every history row keeps the same children.
                                xmlValue.Value = String.Empty
                            Else
                                xmlValue.Value = xmlIndexChild.Element("billingrateindex").Value.ToString

                            End If
                        Else
                            ' The rates container may be absent from the document, for example
                            ' when it has not been filled yet. In that case every history row gets
                            ' an empty index rather than failing.
                            xmlValue.Value = String.Empty
                        End If
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        ' bypassmetadatacheck is written empty on every row and is not taken from
                        ' the source entry.
                        xmlValue = New XElement("bypassmetadatacheck")
                        xmlValue.Value = String.Empty
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        xmlValue = New XElement("active")
                        ' The property is converted implicitly to text when it is assigned to the
                        ' element's string Value.
                        xmlValue.Value = oBilllingRateHistory.Active
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        ' Currency identity elements are built from the currency value alone, with
                        ' an empty name and alternate name.
                        xmlValue = COMUtility.CreateElementsForIdentityField("billingcurrency", oBilllingRateHistory.BillingCurrency, String.Empty, "")
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        xmlValue = New XElement("billingofficerateid")
                        ' Office rate, effective dates and role ids each pass through ValidatedId
                        ' with the same two False flags that are used for every id in this file.
                        xmlValue.Value = COMUtility.ValidatedId(oBilllingRateHistory.BillingOfficeRateId, False, False)
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        xmlValue = New XElement("billingrate")
                        ' Rate, cost and discount figures are written with ToString. For numeric
                        ' types, that text follows the current culture's number format.
                        xmlValue.Value = oBilllingRateHistory.BillingRate.ToString
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        xmlValue = New XElement("billingrateid")
                        xmlValue.Value = strRateId
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        xmlValue = New XElement("billingrateseffectivedatesid")
                        xmlValue.Value = COMUtility.ValidatedId(oBilllingRateHistory.BillingRatesEffectiveDatesId, False, False)
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        xmlValue = New XElement("billingroleid")
                        xmlValue.Value = COMUtility.ValidatedId(oBilllingRateHistory.BillingRoleId, False, False)
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        xmlValue = New XElement("commenthistory")
                        ' This Nothing check matters because assigning Nothing to XElement.Value
                        ' throws. That would abort the loop and keep only the rows appended so
                        ' far.
                        If oBilllingRateHistory.CommentHistory Is Nothing Then
                            xmlValue.Value = ""
                        Else
                            xmlValue.Value = oBilllingRateHistory.CommentHistory.ToString
                        End If
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        xmlValue = COMUtility.CreateElementsForIdentityField("costcurrency", oBilllingRateHistory.CostCurrency, String.Empty, "")
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        xmlValue = New XElement("costrate")
                        xmlValue.Value = oBilllingRateHistory.CostRate.ToString
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        xmlValue = New XElement("createdbyid")
                        ' The creator id is written only when CreatedBy is not reduced to Nothing
                        ' by DBNull2Nothing. Otherwise the element is present but empty, which
                        ' keeps the row's shape fixed.
                        If COMUtility.DBNull2Nothing(oBilllingRateHistory.CreatedBy) IsNot Nothing Then
                            xmlValue.Value = COMUtility.ValidatedId(oBilllingRateHistory.CreatedBy.ActionPerson.Id.ToString, False, False)
                        Else
                            xmlValue.Value = ""
                        End If
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        xmlValue = New XElement("discountpercentage")
                        xmlValue.Value = oBilllingRateHistory.DiscountPercentage.ToString
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        xmlValue = New XElement("effectivedate")
                        ' ToShortDateString uses the current thread culture's short date pattern,
                        ' so the date text depends on the culture the code runs under.
                        xmlValue.Value = oBilllingRateHistory.EffectiveDate.ToShortDateString
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        xmlValue = New XElement("otcostrate")
                        xmlValue.Value = oBilllingRateHistory.OTCostRate.ToString
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        xmlValue = New XElement("requestonly")
                        xmlValue.Value = oBilllingRateHistory.RequestOnly
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        ' Resource becomes an identity element with id, name and alternate name.
                        ' When the resource is missing, the same element is still emitted with all
                        ' three parts empty.
                        If COMUtility.DBNull2Nothing(oBilllingRateHistory.Resource) IsNot Nothing Then
                            Dim strId As String = oBilllingRateHistory.Resource.Id.ToString
                            Dim strName As String = oBilllingRateHistory.Resource.Name.ToString
                            Dim strAltName As String = oBilllingRateHistory.Resource.AlternateName.ToString

                            xmlValue = COMUtility.CreateElementsForIdentityField("resource", strId, strName, strAltName)
                        Else
                            xmlValue = COMUtility.CreateElementsForIdentityField("resource", String.Empty, String.Empty, String.Empty)
                        End If
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        ' Updater id follows the same rule as creator id: an ActionPerson id when
                        ' present, an empty element when not.
                        xmlValue = New XElement("updatedbyid")
                        If COMUtility.DBNull2Nothing(oBilllingRateHistory.UpdatedBy) IsNot Nothing Then
                            xmlValue.Value = COMUtility.ValidatedId(oBilllingRateHistory.UpdatedBy.ActionPerson.Id.ToString, False, False)
                        Else
                            xmlValue.Value = ""
                        End If
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        ' Every row is tagged with ApiAction.Add, whatever the state of the source
                        ' entry. In history rows the action element comes after all data children.
                        xmlValue = New XElement("action")
                        xmlValue.Value = ApiAction.Add
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        ' The row is attached only after all its children are built. A failure
                        ' partway through an entry therefore leaves no half-built row, while rows
                        ' from earlier entries stay in the document.
                        xmlParent.Add(xmlChild)
                        index = index + 1
                    Next oBilllingRateHistory
                End If
            End If
        Catch ex As Exception
            ' On failure the instance exception object receives code -843, labelled with this
            ' collection, and the clone copies the original exception's details. The exception is
            ' not rethrown.
            Me.mCPEx.SetError(-843, "[Engagement Billing Rates History]", True, "")
            mCPEx.CopyError(ex, True)
        Finally
            ' Finally merges the clone into Me.mCPEx and calls WriteLogs on it on every path. The
            ' clone is then dropped, so each call starts from a fresh clone.
            Me.mCPEx.CopyError(mCPEx, False)
            mCPEx.WriteLogs(False)
            mCPEx = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Appends one engagementfixedfee element per entry of oEngagement.EngFixedFees under
    ''' engagement/engagementfixedfees. A Nothing or empty list adds no rows. Logging and error
    ''' handling follow the same clone, record and merge pattern as the history method.
    ''' </summary>
    Private Sub GetFixedFeeNodes(ByVal xmlDoc As XElement, ByRef oEngagement As ApiEngagement)
        Dim xmlChild As XElement
        Dim xmlValue As XElement
        Dim xmlParent As XElement
        Dim index As Integer
        Dim data As List(Of ApiEngFixedFee)
        Dim mCPEx As ApiException = Me.mCPEx.Clone
        ' These three strings are reused for every identity element. Each branch below assigns all
        ' three, so no value from one field or one fee carries into the next.
        Dim strId As String = String.Empty
        Dim strName As String = String.Empty
        Dim strAltName As String = String.Empty
        mCPEx.SetSource(New StackFrame)

        Try
            mCPEx.SetLogs(CPLogLevelType.ApiDetail, "Load fixed fee collection.", "[GetFixedFeeNodes]")


            xmlParent = xmlDoc.Element("engagement").Element("engagementfixedfees")
            data = New List(Of ApiEngFixedFee)
            ' Rows are produced in the list's enumeration order, and the source objects are only
            ' read.
            data = oEngagement.EngFixedFees
            If data IsNot Nothing Then
                If data.Count > 0 Then
                    For Each oFixedFee As ApiEngFixedFee In data
                        xmlChild = New XElement("engagementfixedfee")

                        xmlValue = New XElement("bypassmetadatacheck")
                        xmlValue.Value = String.Empty
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        ' When the fee has no engagement, the engagement identity element is still
                        ' written with empty id, name and alternate name.
                        If COMUtility.DBNull2Nothing(oFixedFee.Engagement) IsNot Nothing Then
                            strId = oFixedFee.Engagement.Id.ToString
                            strName = oFixedFee.Engagement.Name.ToString
                            strAltName = oFixedFee.Engagement.AlternateName.ToString
                        Else
                            strId = String.Empty
                            strName = String.Empty
                            strAltName = String.Empty
                        End If
                        xmlValue = COMUtility.CreateElementsForIdentityField("engagement", strId, strName, strAltName)
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        xmlValue = New XElement("fixedfeeid")
                        ' The fee id, both GL ids and the parent fee id are passed through
                        ' ValidatedId before being written. Descriptions and the user-defined id
                        ' are written as stored.
                        xmlValue.Value = COMUtility.ValidatedId(oFixedFee.FixedFeeId, False, False)
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        xmlValue = New XElement("billed")
                        ' Flags such as Billed, Prepaid and RRUpdate are assigned straight to the
                        ' string Value and rely on implicit conversion to text.
                        xmlValue.Value = oFixedFee.Billed
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        xmlValue = New XElement("billingamount")
                        xmlValue.Value = oFixedFee.BillingAmount.ToString
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        xmlValue = New XElement("billingdate")
                        ' The billing date uses the culture-dependent short date pattern, like the
                        ' effective date in history rows.
                        xmlValue.Value = oFixedFee.BillingDate.ToShortDateString
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        xmlValue = New XElement("createdbyid")
                        ' Creator and updater ids are written as empty elements when
                        ' DBNull2Nothing reduces the person object to Nothing.
                        If COMUtility.DBNull2Nothing(oFixedFee.CreatedBy) IsNot Nothing Then
                            xmlValue.Value = COMUtility.ValidatedId(oFixedFee.CreatedBy.ActionPerson.Id.ToString, False, False)
                        Else
                            xmlValue.Value = ""
                        End If
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        xmlValue = New XElement("crgl")
                        xmlValue.Value = COMUtility.ValidatedId(oFixedFee.CRGL, False, False)
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        xmlValue = New XElement("crgldescription")
                        xmlValue.Value = oFixedFee.CRGLDescription
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        xmlValue = New XElement("deliverable")
                        xmlValue.Value = oFixedFee.Deliverable
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        xmlValue = New XElement("drgl")
                        xmlValue.Value = COMUtility.ValidatedId(oFixedFee.DRGL, False, False)
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        xmlValue = New XElement("drgldescription")
                        xmlValue.Value = oFixedFee.DRGLDescription
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        ' In fee rows the parent fee id is a plain element. Fixed fee item rows
                        ' instead wrap their parent id in an identity element named
                        ' parentfixedfee.
                        xmlValue = New XElement("parentfixedfeeid")
                        xmlValue.Value = COMUtility.ValidatedId(oFixedFee.ParentFixedFeeId, False, False)
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        xmlValue = New XElement("ppc")
                        ' PPC and the revenue fields below are written with ToString, so for
                        ' numeric types their text follows the current culture's number format.
                        xmlValue.Value = oFixedFee.PPC.ToString
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        xmlValue = New XElement("prepaid")
                        xmlValue.Value = oFixedFee.Prepaid
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        xmlValue = New XElement("revadj")
                        xmlValue.Value = oFixedFee.RevAdj.ToString
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        xmlValue = New XElement("revmethdescription")
                        xmlValue.Value = oFixedFee.RevMethDescription
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        xmlValue = New XElement("revmethod")
                        xmlValue.Value = oFixedFee.RevMethod.ToString
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        xmlValue = New XElement("revrec")
                        xmlValue.Value = oFixedFee.RevRec.ToString
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        xmlValue = New XElement("revtent")
                        xmlValue.Value = oFixedFee.RevTent.ToString
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        xmlValue = New XElement("rrupdate")
                        xmlValue.Value = oFixedFee.RRUpdate
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        xmlValue = New XElement("updatedbyid")
                        If COMUtility.DBNull2Nothing(oFixedFee.UpdatedBy) IsNot Nothing Then
                            xmlValue.Value = COMUtility.ValidatedId(oFixedFee.UpdatedBy.ActionPerson.Id.ToString, False, False)
                        Else
                            xmlValue.Value = ""
                        End If
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        xmlValue = New XElement("userdefinedfixedfeeid")
                        ' The user-defined id goes in unvalidated, unlike the fee id above.
                        xmlValue.Value = oFixedFee.UserDefinedFixedFeeId
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        ' Work code, work code category, work location and location group each
                        ' become an identity element. When the lookup is missing, the element is
                        ' written with empty parts.
                        If COMUtility.DBNull2Nothing(oFixedFee.WorkCode) IsNot Nothing Then
                            strId = oFixedFee.WorkCode.Id.ToString
                            strName = oFixedFee.WorkCode.Name.ToString
                            strAltName = oFixedFee.WorkCode.AlternateName.ToString
                        Else
                            strId = String.Empty
                            strName = String.Empty
                            strAltName = String.Empty
                        End If
                        xmlValue = COMUtility.CreateElementsForIdentityField("workcode", strId, strName, strAltName)
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        If COMUtility.DBNull2Nothing(oFixedFee.WorkCodeCategory) IsNot Nothing Then
                            strId = oFixedFee.WorkCodeCategory.Id.ToString
                            strName = oFixedFee.WorkCodeCategory.Name.ToString
                            strAltName = oFixedFee.WorkCodeCategory.AlternateName.ToString
                        Else
                            strId = String.Empty
                            strName = String.Empty
                            strAltName = String.Empty
                        End If
                        xmlValue = COMUtility.CreateElementsForIdentityField("workcodecategory", strId, strName, strAltName)
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        If COMUtility.DBNull2Nothing(oFixedFee.WorkLocation) IsNot Nothing Then
                            strId = oFixedFee.WorkLocation.Id.ToString
                            strName = oFixedFee.WorkLocation.Name.ToString
                            strAltName = oFixedFee.WorkLocation.AlternateName.ToString
                        Else
                            strId = String.Empty
                            strName = String.Empty
                            strAltName = String.Empty
                        End If
                        xmlValue = COMUtility.CreateElementsForIdentityField("worklocation", strId, strName, strAltName)
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        If COMUtility.DBNull2Nothing(oFixedFee.WorkLocationGroup) IsNot Nothing Then
                            strId = oFixedFee.WorkLocationGroup.Id.ToString
                            strName = oFixedFee.WorkLocationGroup.Name.ToString
                            strAltName = oFixedFee.WorkLocationGroup.AlternateName.ToString
                        Else
                            strId = String.Empty
                            strName = String.Empty
                            strAltName = String.Empty
                        End If
                        xmlValue = COMUtility.CreateElementsForIdentityField("worklocationgroup", strId, strName, strAltName)
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        ' In fee rows the action element comes before the invoice, GL,
                        ' do-not-invoice and task-link children, unlike history rows where it is
                        ' last. The order of the Add calls fixes this sequence in the output.
                        xmlValue = New XElement("action")
                        xmlValue.Value = ApiAction.Add
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        xmlValue = New XElement("invoicewhentaskcompleted")
                        ' The remaining flags are converted implicitly to text, like the other
                        ' Boolean-style properties.
                        xmlValue.Value = oFixedFee.InvoiceWhenTaskCompleted
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        'Adding GLA data. Bug : 200583
                        If COMUtility.DBNull2Nothing(oFixedFee.InvoiceGLAId) IsNot Nothing Then
                            strId = oFixedFee.InvoiceGLAId.Id.ToString
                            strName = oFixedFee.InvoiceGLAId.Name.ToString
                            strAltName = oFixedFee.InvoiceGLAId.AlternateName.ToString
                        Else
                            strId = String.Empty
                            strName = String.Empty
                            strAltName = String.Empty
                        End If
                        ' invoiceglaid uses InvoiceGLAId's id, name and alternate name when it is
                        ' not reduced to Nothing, and three empty strings otherwise.
                        xmlValue = COMUtility.CreateElementsForIdentityField("invoiceglaid", strId, strName, strAltName)
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        'Adding DoNotInvoice Bug: 202448
                        xmlValue = New XElement("donotinvoice")
                        ' DoNotInvoice and AllowTaskLink are the last children of every fee row.
                        xmlValue.Value = oFixedFee.DoNotInvoice
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        'Changes for Bug: 201221
                        xmlValue = New XElement("allowtasklink")
                        xmlValue.Value = oFixedFee.AllowTaskLink
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        ' The completed row is attached last, so a failure on one fee keeps the
                        ' earlier complete fee rows but not a partial one.
                        xmlParent.Add(xmlChild)
                        index = index + 1
                    Next oFixedFee
                End If
            End If
        Catch ex As Exception
            ' Failures are recorded under code -843 with the fixed fees label and are not
            ' rethrown. Any fee rows already appended remain in the document.
            Me.mCPEx.SetError(-843, "[Engagement Fixed Fees]", True, "")
            mCPEx.CopyError(ex, True)
        Finally
            ' Merging and logging run on every path, as in the other two methods.
            Me.mCPEx.CopyError(mCPEx, False)
            mCPEx.WriteLogs(False)
            mCPEx = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Appends one engagementfixedfeeitem element per entry of oEngagement.EngFixedFeeItems under
    ''' engagement/engagementfixedfeeitems. Item rows carry a subset of the fee fields plus hasused,
    ''' and have no engagement, GL or revenue-method children.
    ''' </summary>
    Private Sub GetFixedFeeItemNodes(ByVal xmlDoc As XElement, ByRef oEngagement As ApiEngagement)
        Dim xmlChild As XElement
        Dim xmlValue As XElement
        Dim xmlParent As XElement
        Dim index As Integer
        Dim data As List(Of ApiEngFixedFeeItem)
        Dim mCPEx As ApiException = Me.mCPEx.Clone
        Dim strId As String = String.Empty
        Dim strName As String = String.Empty
        Dim strAltName As String = String.Empty
        mCPEx.SetSource(New StackFrame)

        Try
            mCPEx.SetLogs(CPLogLevelType.ApiDetail, "Load fixed fee item collection.", "[GetFixedFeeItemNodes]")


            xmlParent = xmlDoc.Element("engagement").Element("engagementfixedfeeitems")
            data = New List(Of ApiEngFixedFeeItem)
            data = oEngagement.EngFixedFeeItems
            If data IsNot Nothing Then
                If data.Count > 0 Then
                    ' Items are emitted in list order, each as a complete row built before it is
                    ' attached.
                    For Each oFixedFeeItem As ApiEngFixedFeeItem In data
                        xmlChild = New XElement("engagementfixedfeeitem")

                        xmlValue = New XElement("bypassmetadatacheck")
                        xmlValue.Value = String.Empty
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        ' The parent link is an identity element built from ParentFixedFeeId
                        ' alone, with an empty name and alternate name. It ties the item to its
                        ' fee by id only.
                        xmlValue = COMUtility.CreateElementsForIdentityField("parentfixedfee", oFixedFeeItem.ParentFixedFeeId, String.Empty, "")
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        xmlValue = New XElement("billed")
                        ' Billed, Deliverable, HasUsed and Prepaid are stored through implicit
                        ' conversion to text.
                        xmlValue.Value = oFixedFeeItem.Billed
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        xmlValue = New XElement("billingamount")
                        xmlValue.Value = oFixedFeeItem.BillingAmount.ToString
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        xmlValue = New XElement("billingdate")
                        ' The billing date uses the current culture's short date pattern.
                        xmlValue.Value = oFixedFeeItem.BillingDate.ToShortDateString
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        xmlValue = New XElement("createdbyid")
                        If COMUtility.DBNull2Nothing(oFixedFeeItem.CreatedBy) IsNot Nothing Then
                            ' The creator id is written only when the person object is not reduced
                            ' to Nothing; otherwise the element is empty.
                            xmlValue.Value = COMUtility.ValidatedId(oFixedFeeItem.CreatedBy.ActionPerson.Id.ToString, False, False)
                        Else
                            xmlValue.Value = ""
                        End If
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        xmlValue = New XElement("deliverable")
                        xmlValue.Value = oFixedFeeItem.Deliverable
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        xmlValue = New XElement("fixedfeeid")
                        ' The item's own fee id is validated the same way as the fee ids in fee
                        ' rows.
                        xmlValue.Value = COMUtility.ValidatedId(oFixedFeeItem.FixedFeeId, False, False)
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        xmlValue = New XElement("hasused")
                        ' hasused appears only on item rows, not on fee rows.
                        xmlValue.Value = oFixedFeeItem.HasUsed
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        xmlValue = New XElement("prepaid")
                        xmlValue.Value = oFixedFeeItem.Prepaid
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        xmlValue = New XElement("revrec")
                        ' RevRec is the only revenue field carried on items.
                        xmlValue.Value = oFixedFeeItem.RevRec.ToString
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        xmlValue = New XElement("updatedbyid")
                        If COMUtility.DBNull2Nothing(oFixedFeeItem.UpdatedBy) IsNot Nothing Then
                            xmlValue.Value = COMUtility.ValidatedId(oFixedFeeItem.UpdatedBy.ActionPerson.Id.ToString, False, False)
                        Else
                            xmlValue.Value = ""
                        End If
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        xmlValue = New XElement("userdefinedfixedfeeid")
                        xmlValue.Value = oFixedFeeItem.UserDefinedFixedFeeId
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        ' The four work and location identity elements follow the same pattern as
                        ' in fee rows: full parts when present, empty parts when missing.
                        If COMUtility.DBNull2Nothing(oFixedFeeItem.WorkCode) IsNot Nothing Then
                            strId = oFixedFeeItem.WorkCode.Id.ToString
                            strName = oFixedFeeItem.WorkCode.Name.ToString
                            strAltName = oFixedFeeItem.WorkCode.AlternateName.ToString
                        Else
                            strId = String.Empty
                            strName = String.Empty
                            strAltName = String.Empty
                        End If
                        xmlValue = COMUtility.CreateElementsForIdentityField("workcode", strId, strName, strAltName)
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        If COMUtility.DBNull2Nothing(oFixedFeeItem.WorkCodeCategory) IsNot Nothing Then
                            strId = oFixedFeeItem.WorkCodeCategory.Id.ToString
                            strName = oFixedFeeItem.WorkCodeCategory.Name.ToString
                            strAltName = oFixedFeeItem.WorkCodeCategory.AlternateName.ToString
                        Else
                            strId = String.Empty
                            strName = String.Empty
                            strAltName = String.Empty
                        End If
                        xmlValue = COMUtility.CreateElementsForIdentityField("workcodecategory", strId, strName, strAltName)
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        If COMUtility.DBNull2Nothing(oFixedFeeItem.WorkLocation) IsNot Nothing Then
                            strId = oFixedFeeItem.WorkLocation.Id.ToString
                            strName = oFixedFeeItem.WorkLocation.Name.ToString
                            strAltName = oFixedFeeItem.WorkLocation.AlternateName.ToString
                        Else
                            strId = String.Empty
                            strName = String.Empty
                            strAltName = String.Empty
                        End If
                        xmlValue = COMUtility.CreateElementsForIdentityField("worklocation", strId, strName, strAltName)
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        If COMUtility.DBNull2Nothing(oFixedFeeItem.WorkLocationGroup) IsNot Nothing Then
                            strId = oFixedFeeItem.WorkLocationGroup.Id.ToString
                            strName = oFixedFeeItem.WorkLocationGroup.Name.ToString
                            strAltName = oFixedFeeItem.WorkLocationGroup.AlternateName.ToString
                        Else
                            strId = String.Empty
                            strName = String.Empty
                            strAltName = String.Empty
                        End If
                        xmlValue = COMUtility.CreateElementsForIdentityField("worklocationgroup", strId, strName, strAltName)
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        ' The action element sits in the same relative position as in fee rows:
                        ' after the location group and before the invoice-related children.
                        xmlValue = New XElement("action")
                        xmlValue.Value = ApiAction.Add
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        xmlValue = New XElement("invoicewhentaskcompleted")
                        xmlValue.Value = oFixedFeeItem.InvoiceWhenTaskCompleted
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        'Adding GLA data. Bug : 200583
                        If COMUtility.DBNull2Nothing(oFixedFeeItem.InvoiceGLAId) IsNot Nothing Then
                            ' The invoice GL identity uses the item's own InvoiceGLAId, not the
                            ' parent fee's.
                            strId = oFixedFeeItem.InvoiceGLAId.Id.ToString
                            strName = oFixedFeeItem.InvoiceGLAId.Name.ToString
                            strAltName = oFixedFeeItem.InvoiceGLAId.AlternateName.ToString
                        Else
                            strId = String.Empty
                            strName = String.Empty
                            strAltName = String.Empty
                        End If
                        xmlValue = COMUtility.CreateElementsForIdentityField("invoiceglaid", strId, strName, strAltName)
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        'Adding DoNotInvoice Bug: 202448
                        xmlValue = New XElement("donotinvoice")
                        ' DoNotInvoice and AllowTaskLink close each item row, matching the fee row
                        ' layout.
                        xmlValue.Value = oFixedFeeItem.DoNotInvoice
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        'Changes for Bug: 201221
                        xmlValue = New XElement("allowtasklink")
                        xmlValue.Value = oFixedFeeItem.AllowTaskLink
                        xmlChild.Add(xmlValue)
                        xmlValue = Nothing

                        ' The row joins the container only once it is complete, so a failure keeps
                        ' the earlier items and drops the failing one.
                        xmlParent.Add(xmlChild)
                        index = index + 1
                    Next oFixedFeeItem
                End If
            End If
        Catch ex As Exception
            ' Failures are recorded under code -843 with the fixed fee items label. Rows already
            ' appended stay in the document.
            Me.mCPEx.SetError(-843, "[Engagement Fixed Fee Items]", True, "")
            mCPEx.CopyError(ex, True)
        Finally
            ' The clone's errors and logs are merged and written on both the success path and the
            ' failure path before the clone is released.
            Me.mCPEx.CopyError(mCPEx, False)
            mCPEx.WriteLogs(False)
            mCPEx = Nothing
        End Try
    End Sub

#End Region

#End Region

#End Region ' Private methods

End Class
