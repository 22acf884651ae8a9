' Serialises an engagement's child collections (products, projected resources and request
' processing rules) into XML. Each private routine reads one list from the engagement object,
' builds one element per item from a fixed sequence of named children, and appends it under a
' container element that must already exist beneath the 'engagement' element of the passed
' XElement. Reference-valued fields become identity elements through
' CreateElementsForIdentityField, fed with id, name and alternate-name strings that are emptied
' when the reference is absent, and every item element carries the AlbezoAPIAction.Delete value in
' its 'action' child. All three routines share one error pattern: they work on a clone of mCPEx,
' record any exception as error -843 with a section label, and in Finally copy the clone back into
' mCPEx and write its logs, so callers learn of failures through mCPEx rather than through a
' thrown exception.
Imports System.Xml

Imports ObjectsComparer
Imports System.IO
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.UIBase

Partial Public Class ApiEngagement
    Inherits APIEntityBase
    Implements IEngagementBase

#Region " Get Child Nodes "
    ''' <summary>
    ''' This method takes an Xml document containing an Engagement and 
    '''     updates the xml with any product nodes
    ''' </summary>
    ''' <param name="xmlDoc">xml to be updated containing engagement node</param>
    ''' <param name="oEngagement">
    '''     Engagement object that contains a list of products. 
    ''' </param>
    ''' <remarks></remarks>
    Private Sub GetProductNodes(ByVal xmlDoc As XElement, ByRef oEngagement As ApiEngagement)
        ' Logs and errors from this routine collect on a clone of the shared mCPEx, and the
        ' Finally block merges them back with CopyError, so mCPEx is only updated once the routine
        ' has finished, whether or not it failed.
        Dim ex As ApiException = mCPEx.Clone
        ' The clone is given a StackFrame built inside this method as its source, so whatever
        ' SetSource records about the origin refers to this routine rather than to its caller.
        ex.SetSource(New StackFrame())
        Try
            ' The FXINFO entry is only queued on the clone here; it is passed to WriteLogs in the
            ' Finally block on every path, including the path where the Catch has run.
            ex.SetLogs(CPLogLevelType.FXINFO, "Load product collection.", "[GetProductNodes]")
            ' xmlDoc must hold an 'engagement' child that in turn holds 'engagementproducts'. If
            ' 'engagement' is missing, the chained Element call throws here. If only
            ' 'engagementproducts' is missing, parentNode is Nothing and the failure shows up
            ' later at parentNode.Add, and then only when there is at least one product. Either
            ' way the Catch records error -843 and nothing is rethrown.
            Dim parentNode = xmlDoc.Element("engagement").Element("engagementproducts")
            Dim productList As List(Of ApiEngProduct) = New List(Of ApiEngProduct)
            ' productList ends up referring to oEngagement.EngProducts itself, so the loop reads
            ' the products in their stored order. oEngagement is only read and never reassigned,
            ' even though it is passed ByRef.
            productList = oEngagement.EngProducts

            ' A Nothing or empty product list writes nothing, leaves the container element exactly
            ' as it was and raises no error.
            If productList IsNot Nothing AndAlso productList.Count > 0 Then
                Dim i = 0
                Dim cpNode As XElement
                Dim cpChildNode As XElement
                ' These three strings are shared by every identity-field section in the loop. Each
                ' section sets all three in both branches of its If, so no value carries over from
                ' an earlier reference or an earlier product.
                Dim cpIdString As String = String.Empty
                Dim cpNameString As String = String.Empty
                Dim cpAlternateKeyString As String = String.Empty

                ' Each product becomes one 'engagementproduct' element, and its children appear in
                ' the output in the order they are appended below. The element is attached to the
                ' container only after all its children are built. An exception part-way through
                ' leaves the earlier products in the document and drops the current product and
                ' all later ones, because the Catch ends the whole loop.
                For Each apiEngProduct As ApiEngProduct In productList
                    cpNode = New XElement("engagementproduct")
                    ' bypassmetadatacheck is always the first child of a product element and
                    ' always empty, whatever the product holds.
                    cpChildNode = New XElement("bypassmetadatacheck")
                    cpChildNode.Value = String.Empty
                    cpNode.Add(cpChildNode)
                    ' Setting cpChildNode to Nothing after each Add only drops the local
                    ' reference. The element stays attached to cpNode, and the variable is simply
                    ' reused for the next child.
                    cpChildNode = Nothing
                    'engagement
                    If DBNull2Nothing(apiEngProduct.Engagement) IsNot Nothing Then
                        cpIdString = apiEngProduct.Engagement.Id.ToString
                        ' Calling ToString on a Nothing Name or AlternateName throws, which
                        ' abandons the current product and all remaining ones through the Catch.
                        cpNameString = apiEngProduct.Engagement.Name.ToString
                        cpAlternateKeyString = apiEngProduct.Engagement.AlternateName.ToString
                    Else
                        cpIdString = String.Empty
                        cpNameString = String.Empty
                        cpAlternateKeyString = String.Empty
                    End If
                    ' The element built by CreateElementsForIdentityField is added as a single
                    ' child named after the field. The same pattern is used for product, project,
                    ' resource, worklocation, worklocationgroup, billablestatus and invoiceglaid
                    ' below.
                    cpChildNode = CreateElementsForIdentityField("engagement", cpIdString, cpNameString, cpAlternateKeyString)
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'engagementproductid
                    cpChildNode = New XElement("engagementproductid")
                    ' Identifier values (engagementproductid, createdbyid, crgl, drgl,
                    ' updatedbyid) go through ValidatedId with both flags False, and the string it
                    ' returns becomes the element text. Descriptions, flags and amounts are
                    ' written without that step.
                    cpChildNode.Value = ValidatedId(apiEngProduct.EngProductId, False, False)
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'billed
                    cpChildNode = New XElement("billed")
                    ' Assigning a value that is not a String to Value relies on VB's implicit
                    ' conversion, so the element text is whatever that conversion produces, for
                    ' example True or False for a Boolean.
                    cpChildNode.Value = apiEngProduct.Billed
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'createdbyid
                    cpChildNode = New XElement("createdbyid")
                    If DBNull2Nothing(apiEngProduct.CreatedBy) IsNot Nothing Then
                        ' Only CreatedBy.ActionPerson.Id is written here, not an identity triple,
                        ' and an absent CreatedBy gives an empty element. A CreatedBy whose
                        ' ActionPerson is Nothing throws and ends the loop through the Catch.
                        cpChildNode.Value = ValidatedId(apiEngProduct.CreatedBy.ActionPerson.Id.ToString, False, False)
                    Else
                        cpChildNode.Value = ""
                    End If
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'crgl
                    cpChildNode = New XElement("crgl")
                    cpChildNode.Value = ValidatedId(apiEngProduct.CRGL, False, False)
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'crgldescription
                    cpChildNode = New XElement("crgldescription")
                    ' The XElement.Value setter throws ArgumentNullException when given Nothing,
                    ' so a Nothing description stops the loop through the Catch. The currentstatus
                    ' field in the projected-resource routine is checked against Nothing before
                    ' assignment for this reason.
                    cpChildNode.Value = apiEngProduct.CRGLDescription
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'description
                    cpChildNode = New XElement("description")
                    cpChildNode.Value = apiEngProduct.Description
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'drgl
                    cpChildNode = New XElement("drgl")
                    cpChildNode.Value = ValidatedId(apiEngProduct.DRGL, False, False)
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'drgldescription
                    cpChildNode = New XElement("drgldescription")
                    cpChildNode.Value = apiEngProduct.DRGLDescription
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'fixedcost
                    cpChildNode = New XElement("fixedcost")
                    cpChildNode.Value = apiEngProduct.FixedCost
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'fixedcostoverride
                    cpChildNode = New XElement("fixedcostoverride")
                    cpChildNode.Value = apiEngProduct.FixedCostOverride
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'negotiatedprice
                    cpChildNode = New XElement("negotiatedprice")
                    ' Numbers converted with ToString follow the current culture, so a value of
                    ' 1234.5 is written as 1234,5 on a system whose decimal separator is a comma.
                    cpChildNode.Value = apiEngProduct.NegotiatedPrice.ToString
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'ppc
                    cpChildNode = New XElement("ppc")
                    cpChildNode.Value = apiEngProduct.PPC.ToString
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'product
                    If DBNull2Nothing(apiEngProduct.Product) IsNot Nothing Then
                        cpIdString = apiEngProduct.Product.Id.ToString
                        cpNameString = apiEngProduct.Product.Name.ToString
                        cpAlternateKeyString = apiEngProduct.Product.AlternateName.ToString
                    Else
                        cpIdString = String.Empty
                        cpNameString = String.Empty
                        cpAlternateKeyString = String.Empty
                    End If
                    cpChildNode = CreateElementsForIdentityField("product", cpIdString, cpNameString, cpAlternateKeyString)
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'productdate
                    cpChildNode = New XElement("productdate")
                    ' ToShortDateString drops the time of day and uses the current culture's short
                    ' date pattern, so the same product can produce different text on machines
                    ' with different regional settings.
                    cpChildNode.Value = apiEngProduct.ProductDate.ToShortDateString
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'productnegotiatedcost
                    cpChildNode = New XElement("productnegotiatedcost")
                    cpChildNode.Value = apiEngProduct.ProductNegotiatedCost.ToString
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'project
                    If DBNull2Nothing(apiEngProduct.Project) IsNot Nothing Then
                        cpIdString = apiEngProduct.Project.Id.ToString
                        cpNameString = apiEngProduct.Project.Name.ToString
                        cpAlternateKeyString = apiEngProduct.Project.AlternateName.ToString
                    Else
                        cpIdString = String.Empty
                        cpNameString = String.Empty
                        cpAlternateKeyString = String.Empty
                    End If
                    cpChildNode = CreateElementsForIdentityField("project", cpIdString, cpNameString, cpAlternateKeyString)
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'quantity
                    cpChildNode = New XElement("quantity")
                    cpChildNode.Value = apiEngProduct.Quantity.ToString
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'resource
                    If DBNull2Nothing(apiEngProduct.Resource) IsNot Nothing Then
                        cpIdString = apiEngProduct.Resource.Id.ToString
                        cpNameString = apiEngProduct.Resource.Name.ToString
                        cpAlternateKeyString = apiEngProduct.Resource.AlternateName.ToString
                    Else
                        cpIdString = String.Empty
                        cpNameString = String.Empty
                        cpAlternateKeyString = String.Empty
                    End If
                    cpChildNode = CreateElementsForIdentityField("resource", cpIdString, cpNameString, cpAlternateKeyString)
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'revadj
                    cpChildNode = New XElement("revadj")
                    cpChildNode.Value = apiEngProduct.RevAdj.ToString
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'revmethdescription
                    cpChildNode = New XElement("revmethdescription")
                    cpChildNode.Value = apiEngProduct.RevMethDescription
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'revmethod
                    cpChildNode = New XElement("revmethod")
                    cpChildNode.Value = apiEngProduct.RevMethod.ToString
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'revrec
                    cpChildNode = New XElement("revrec")
                    cpChildNode.Value = apiEngProduct.RevRec.ToString
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'revtent
                    cpChildNode = New XElement("revtent")
                    cpChildNode.Value = apiEngProduct.RevTent.ToString
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'rrupdate
                    cpChildNode = New XElement("rrupdate")
                    cpChildNode.Value = apiEngProduct.RRUpdate
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'standardcost
                    cpChildNode = New XElement("standardcost")
                    cpChildNode.Value = apiEngProduct.StandardCost.ToString
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'updatedbyid
                    cpChildNode = New XElement("updatedbyid")
                    If DBNull2Nothing(apiEngProduct.UpdatedBy) IsNot Nothing Then
                        cpChildNode.Value = ValidatedId(apiEngProduct.UpdatedBy.ActionPerson.Id.ToString, False, False)
                    Else
                        cpChildNode.Value = ""
                    End If
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'worklocation
                    If DBNull2Nothing(apiEngProduct.WorkLocation) IsNot Nothing Then
                        cpIdString = apiEngProduct.WorkLocation.Id.ToString
                        cpNameString = apiEngProduct.WorkLocation.Name.ToString
                        cpAlternateKeyString = apiEngProduct.WorkLocation.AlternateName.ToString
                    Else
                        cpIdString = String.Empty
                        cpNameString = String.Empty
                        cpAlternateKeyString = String.Empty
                    End If
                    cpChildNode = CreateElementsForIdentityField("worklocation", cpIdString, cpNameString, cpAlternateKeyString)
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'worklocationgroup
                    If DBNull2Nothing(apiEngProduct.WorkLocationGroup) IsNot Nothing Then
                        cpIdString = apiEngProduct.WorkLocationGroup.Id.ToString
                        cpNameString = apiEngProduct.WorkLocationGroup.Name.ToString
                        cpAlternateKeyString = apiEngProduct.WorkLocationGroup.AlternateName.ToString
                    Else
                        cpIdString = String.Empty
                        cpNameString = String.Empty
                        cpAlternateKeyString = String.Empty
                    End If
                    cpChildNode = CreateElementsForIdentityField("worklocationgroup", cpIdString, cpNameString, cpAlternateKeyString)
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'action (requires same format as in Engagement attributes response file EngagementAttributeList.xml
                    cpChildNode = New XElement("action")
                    ' Every product element is given the Delete action, regardless of the
                    ' product's own values. The element text is whatever AlbezoAPIAction.Delete
                    ' converts to when assigned to a String.
                    cpChildNode.Value = AlbezoAPIAction.Delete
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'allowtasklink
                    cpChildNode = New XElement("allowtasklink")
                    cpChildNode.Value = apiEngProduct.AllowTaskLink
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'islinkedtotask
                    cpChildNode = New XElement("islinkedtotask")
                    cpChildNode.Value = apiEngProduct.IsLinkedToTask
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'billablestatus
                    If DBNull2Nothing(apiEngProduct.BillableStatus) IsNot Nothing Then
                        cpIdString = apiEngProduct.BillableStatus.Id.ToString
                        cpNameString = apiEngProduct.BillableStatus.Name.ToString
                        cpAlternateKeyString = apiEngProduct.BillableStatus.AlternateName.ToString
                    Else
                        cpIdString = String.Empty
                        cpNameString = String.Empty
                        cpAlternateKeyString = String.Empty
                    End If
                    cpChildNode = CreateElementsForIdentityField("billablestatus", cpIdString, cpNameString, cpAlternateKeyString)
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'invoiceglaid
                    If DBNull2Nothing(apiEngProduct.InvoiceGLAId) IsNot Nothing Then
                        cpIdString = apiEngProduct.InvoiceGLAId.Id.ToString
                        cpNameString = apiEngProduct.InvoiceGLAId.Name.ToString
                        cpAlternateKeyString = apiEngProduct.InvoiceGLAId.AlternateName.ToString
                    Else
                        cpIdString = String.Empty
                        cpNameString = String.Empty
                        cpAlternateKeyString = String.Empty
                    End If
                    cpChildNode = CreateElementsForIdentityField("invoiceglaid", cpIdString, cpNameString, cpAlternateKeyString)
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'donotinvoice
                    cpChildNode = New XElement("donotinvoice")
                    cpChildNode.Value = apiEngProduct.DoNotInvoice
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'allowtasklink
                    cpChildNode = New XElement("allowtasklink")
                    cpChildNode.Value = apiEngProduct.AllowTaskLink
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    ' XElement.Add appends, so any children already in the container stay ahead of
                    ' the new product elements, and products keep their list order.
                    parentNode.Add(cpNode)
                    i += 1
                Next
            End If
        Catch ex1 As Exception
            ' The error is recorded on mCPEx with code -843 and a label naming the section, and
            ' the exception details are copied into the clone. Nothing is rethrown, so the caller
            ' carries on and must inspect mCPEx to learn that the product nodes are incomplete.
            mCPEx.SetError(-843, "[Engagement Products]", True, "")
            ex.CopyError(ex1, True)
        Finally
            ' This runs on success and on failure alike. The clone's state is copied back into
            ' mCPEx without overwriting the error set in the Catch (CopyError receives False here,
            ' where the Catch passes True), and the queued log entries are written.
            mCPEx.CopyError(ex, False)
            ex.WriteLogs(False)
            ex = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' This method takes an Xml document containing an Engagement and 
    '''     updates the xml with any engagement projected resource nodes
    ''' </summary>
    ''' <param name="xmlDoc">xml to be updated containing engagement node</param>
    ''' <param name="oEngagement">
    '''     Engagement object that contains a list of projected resources. 
    ''' </param>
    ''' <remarks></remarks>
    Private Sub GetProjectedResourceNodes(ByVal xmlDoc As XElement, ByRef oEngagement As ApiEngagement)
        ' This routine uses the same clone-and-merge error handling as the product routine, and
        ' its outcome is reported only through mCPEx.
        Dim ex As ApiException = mCPEx.Clone
        ex.SetSource(New StackFrame())
        Try

            Dim counter As Integer
            Dim cpNode As XElement
            Dim cpChildNode As XElement
            Dim cpIdString As String = String.Empty
            Dim cpNameString As String = String.Empty
            Dim cpAlternateKeyString As String = String.Empty

            ex.SetLogs(CPLogLevelType.FXINFO, "Load projected resource collection.", "[GetProjectedResourceNodes]")


            ' This needs an 'engagementprojectedresources' container under 'engagement'. A missing
            ' element fails in the same way as in the product routine: immediately if 'engagement'
            ' is absent, and at the first Add otherwise.
            Dim parentNode = xmlDoc.Element("engagement").Element("engagementprojectedresources")
            Dim projectedResourceList As List(Of ApiEngProjectedResource) = New List(Of ApiEngProjectedResource)
            projectedResourceList = oEngagement.EngProjectedResources


            ' A Nothing or empty EngProjectedResources list leaves the container untouched and
            ' sets no error.
            If projectedResourceList IsNot Nothing AndAlso projectedResourceList.Count > 0 Then

                ' One complete 'engagementprojectedresource' element is built per item before it
                ' is added. It holds identity triples for engagement, billingoffice, billingrole,
                ' cpfunction, resource, requestedresource and task, and plain values for the
                ' remaining fields.
                For Each apiEngProjectedResource As ApiEngProjectedResource In projectedResourceList

                    'engagementprojectedresource
                    cpNode = New XElement("engagementprojectedresource")

                    'bypassmetadatacheck
                    cpChildNode = New XElement("bypassmetadatacheck")
                    cpChildNode.Value = String.Empty
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'engagement
                    If DBNull2Nothing(apiEngProjectedResource.Engagement) IsNot Nothing Then
                        cpIdString = apiEngProjectedResource.Engagement.Id.ToString
                        cpNameString = apiEngProjectedResource.Engagement.Name.ToString
                        cpAlternateKeyString = apiEngProjectedResource.Engagement.AlternateName.ToString
                    Else
                        cpIdString = String.Empty
                        cpNameString = String.Empty
                        cpAlternateKeyString = String.Empty
                    End If
                    cpChildNode = CreateElementsForIdentityField("engagement", cpIdString, cpNameString, cpAlternateKeyString)
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'projectedresourceid
                    cpChildNode = New XElement("projectedresourceid")
                    cpChildNode.Value = ValidatedId(apiEngProjectedResource.ProjectedResourceId, False, False)
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'billingoffice
                    If DBNull2Nothing(apiEngProjectedResource.BillingOffice) IsNot Nothing Then
                        cpIdString = apiEngProjectedResource.BillingOffice.Id.ToString
                        cpNameString = apiEngProjectedResource.BillingOffice.Name.ToString
                        cpAlternateKeyString = apiEngProjectedResource.BillingOffice.AlternateName.ToString
                    Else
                        cpIdString = String.Empty
                        cpNameString = String.Empty
                        cpAlternateKeyString = String.Empty
                    End If
                    cpChildNode = CreateElementsForIdentityField("billingoffice", cpIdString, cpNameString, cpAlternateKeyString)
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'billingrole
                    If DBNull2Nothing(apiEngProjectedResource.BillingRole) IsNot Nothing Then
                        cpIdString = apiEngProjectedResource.BillingRole.Id.ToString
                        cpNameString = apiEngProjectedResource.BillingRole.Name.ToString
                        cpAlternateKeyString = apiEngProjectedResource.BillingRole.AlternateName.ToString
                    Else
                        cpIdString = String.Empty
                        cpNameString = String.Empty
                        cpAlternateKeyString = String.Empty
                    End If
                    cpChildNode = CreateElementsForIdentityField("billingrole", cpIdString, cpNameString, cpAlternateKeyString)
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'comments
                    cpChildNode = New XElement("comments")
                    cpChildNode.Value = apiEngProjectedResource.Comments
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'cpfunction
                    If DBNull2Nothing(apiEngProjectedResource.CPFunction) IsNot Nothing Then
                        cpIdString = apiEngProjectedResource.CPFunction.Id.ToString
                        cpNameString = apiEngProjectedResource.CPFunction.Name.ToString
                        cpAlternateKeyString = apiEngProjectedResource.CPFunction.AlternateName.ToString
                    Else
                        cpIdString = String.Empty
                        cpNameString = String.Empty
                        cpAlternateKeyString = String.Empty
                    End If
                    cpChildNode = CreateElementsForIdentityField("cpfunction", cpIdString, cpNameString, cpAlternateKeyString)
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'createdbyid
                    cpChildNode = New XElement("createdbyid")
                    If DBNull2Nothing(apiEngProjectedResource.CreatedBy) IsNot Nothing Then
                        ' Only the person id of CreatedBy reaches the XML. A CreatedBy that is
                        ' present but whose ActionPerson is Nothing throws, which abandons the
                        ' remaining resources.
                        cpChildNode.Value = ValidatedId(apiEngProjectedResource.CreatedBy.ActionPerson.Id.ToString, False, False)
                    Else
                        cpChildNode.Value = ""
                    End If
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'currentstatus
                    cpChildNode = New XElement("currentstatus")
                    ' CurrentStatus is compared with Nothing directly, without DBNull2Nothing,
                    ' because assigning Nothing to XElement.Value would throw. A missing status
                    ' therefore becomes an empty element instead of ending the loop.
                    If apiEngProjectedResource.CurrentStatus IsNot Nothing Then
                        cpChildNode.Value = apiEngProjectedResource.CurrentStatus
                    Else
                        cpChildNode.Value = ""
                    End If
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'estimatedhours
                    cpChildNode = New XElement("estimatedhours")
                    ' EstimatedHours is converted with the current culture, so its decimal
                    ' separator follows the regional settings of the running process.
                    cpChildNode.Value = apiEngProjectedResource.EstimatedHours.ToString
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'finishdate
                    cpChildNode = New XElement("finishdate")
                    ' FinishDate and StartDate are both written with ToShortDateString, so they
                    ' share the current culture's pattern and lose any time of day.
                    cpChildNode.Value = apiEngProjectedResource.FinishDate.ToShortDateString
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'initiatorid
                    cpChildNode = New XElement("initiatorid")
                    ' Only a non-Nothing InitiatorId is passed to ValidatedId, and Nothing gives
                    ' an empty element. projectedresourceid and requestid are passed to
                    ' ValidatedId without this check.
                    If apiEngProjectedResource.InitiatorId IsNot Nothing Then
                        cpChildNode.Value = ValidatedId(apiEngProjectedResource.InitiatorId, False, False)
                    Else
                        cpChildNode.Value = ""
                    End If
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'requestid
                    cpChildNode = New XElement("requestid")
                    cpChildNode.Value = ValidatedId(apiEngProjectedResource.RequestId, False, False)
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'requestnumber
                    cpChildNode = New XElement("requestnumber")
                    cpChildNode.Value = apiEngProjectedResource.RequestNumber
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'resource
                    If DBNull2Nothing(apiEngProjectedResource.Resource) IsNot Nothing Then
                        cpIdString = apiEngProjectedResource.Resource.Id.ToString
                        cpNameString = apiEngProjectedResource.Resource.Name.ToString
                        cpAlternateKeyString = apiEngProjectedResource.Resource.AlternateName.ToString
                    Else
                        cpIdString = String.Empty
                        cpNameString = String.Empty
                        cpAlternateKeyString = String.Empty
                    End If
                    cpChildNode = CreateElementsForIdentityField("resource", cpIdString, cpNameString, cpAlternateKeyString)
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'requestedresource
                    If DBNull2Nothing(apiEngProjectedResource.RequestedResource) IsNot Nothing Then
                        cpIdString = apiEngProjectedResource.RequestedResource.Id.ToString
                        cpNameString = apiEngProjectedResource.RequestedResource.Name.ToString
                        cpAlternateKeyString = apiEngProjectedResource.RequestedResource.AlternateName.ToString
                    Else
                        cpIdString = String.Empty
                        cpNameString = String.Empty
                        cpAlternateKeyString = String.Empty
                    End If
                    cpChildNode = CreateElementsForIdentityField("requestedresource", cpIdString, cpNameString, cpAlternateKeyString)
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'softbooked
                    cpChildNode = New XElement("softbooked")
                    ' SoftBooked, and TaskCreated below, are written through implicit conversion
                    ' to String, so their text is the default VB conversion of the stored value.
                    cpChildNode.Value = apiEngProjectedResource.SoftBooked
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'startdate
                    cpChildNode = New XElement("startdate")
                    cpChildNode.Value = apiEngProjectedResource.StartDate.ToShortDateString
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'task
                    If DBNull2Nothing(apiEngProjectedResource.Task) IsNot Nothing Then
                        cpIdString = apiEngProjectedResource.Task.Id.ToString
                        cpNameString = apiEngProjectedResource.Task.Name.ToString
                        cpAlternateKeyString = apiEngProjectedResource.Task.AlternateName.ToString
                    Else
                        cpIdString = String.Empty
                        cpNameString = String.Empty
                        cpAlternateKeyString = String.Empty
                    End If
                    cpChildNode = CreateElementsForIdentityField("task", cpIdString, cpNameString, cpAlternateKeyString)
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'taskcreated
                    cpChildNode = New XElement("taskcreated")
                    cpChildNode.Value = apiEngProjectedResource.TaskCreated
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'updatedbyid
                    cpChildNode = New XElement("updatedbyid")
                    If DBNull2Nothing(apiEngProjectedResource.UpdatedBy) IsNot Nothing Then
                        cpChildNode.Value = ValidatedId(apiEngProjectedResource.UpdatedBy.ActionPerson.Id.ToString, False, False)
                    Else
                        cpChildNode.Value = ""
                    End If
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'action (requires same format as in Engagement attributes response file EngagementAttributeList.xml
                    cpChildNode = New XElement("action")
                    ' As with products, every projected-resource element carries the Delete
                    ' action, whatever the item's other values are.
                    cpChildNode.Value = AlbezoAPIAction.Delete
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    ' Each resource element is appended after any existing children of the
                    ' container, so list order is kept in the output.
                    parentNode.Add(cpNode)
                    counter = counter + 1
                Next
            End If
        Catch ex1 As Exception
            ' The same code -843 is used as in the other routines, and only the label tells this
            ' failure apart. Resource elements added before the failure remain in the document.
            mCPEx.SetError(-843, "[Engagement Projected resources]", True, "")
            ex.CopyError(ex1, True)
        Finally
            mCPEx.CopyError(ex, False)
            ex.WriteLogs(False)
            ex = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' This method takes an Xml document containing an Engagement and 
    '''     updates the xml with any request processing rules nodes
    ''' </summary>
    ''' <param name="xmlDoc">xml to be updated containing engagement node</param>
    ''' <param name="oEngagement">
    '''     Engagement object that contains a list of request processing rules. 
    ''' </param>
    ''' <remarks></remarks>
    Private Sub GetRequestProcessingRuleNodes(ByVal xmlDoc As XElement, ByRef oEngagement As ApiEngagement)
        ' This routine uses the same clone-and-merge error handling as the other two routines, and
        ' a failure is visible only through mCPEx.
        Dim ex As ApiException = mCPEx.Clone
        ex.SetSource(New StackFrame())
        Try
            Dim counter As Integer
            Dim cpNode As XElement
            Dim cpChildNode As XElement
            ' engagementFlag makes the shared header (one bypassmetadatacheck and one engagement
            ' identity element) get written once, taken from the first rule, directly under the
            ' container rather than inside each rule element.
            Dim engagementFlag As Boolean = False
            Dim cpIdString As String = String.Empty
            Dim cpNameString As String = String.Empty
            Dim cpAlternateKeyString As String = String.Empty

            ex.SetLogs(CPLogLevelType.FXINFO, "Load request processing rule collection.", "[GetRequestProcessingRuleNodes]")

            ' This requires an 'engagementrequestprocessingrules' container under 'engagement'. If
            ' it is missing, the first header Add throws, and only when the list has at least one
            ' rule.
            Dim parentNode = xmlDoc.Element("engagement").Element("engagementrequestprocessingrules")
            Dim RequestProcessingRuleList As List(Of ApiEngRequestProcessingRule) = New List(Of ApiEngRequestProcessingRule)
            RequestProcessingRuleList = oEngagement.EngRequestProcessingRules

            ' With a Nothing or empty list, neither the header nor any rule element is written, so
            ' the container gets no engagement element at all.
            If RequestProcessingRuleList IsNot Nothing AndAlso RequestProcessingRuleList.Count > 0 Then

                For Each apiEngRequestProcessingRule As ApiEngRequestProcessingRule In RequestProcessingRuleList

                    'write engagement only once
                    If engagementFlag = False Then
                        'bypassmetadatacheck
                        cpChildNode = New XElement("bypassmetadatacheck")
                        ' Unlike the other two routines, these header children go straight into
                        ' parentNode. For example, three rules yield bypassmetadatacheck,
                        ' engagement and then three engagementrequestprocessingrule elements, in
                        ' that order.
                        cpChildNode.Value = String.Empty
                        parentNode.Add(cpChildNode)
                        cpChildNode = Nothing

                        'write engagement only once
                        If DBNull2Nothing(apiEngRequestProcessingRule.Engagement) IsNot Nothing Then
                            ' Only the first rule's Engagement is read. The Engagement values of
                            ' later rules are never consulted, even if they differ.
                            cpIdString = apiEngRequestProcessingRule.Engagement.Id.ToString
                            cpNameString = apiEngRequestProcessingRule.Engagement.Name.ToString
                            cpAlternateKeyString = apiEngRequestProcessingRule.Engagement.AlternateName.ToString
                        Else
                            cpIdString = String.Empty
                            cpNameString = String.Empty
                            cpAlternateKeyString = String.Empty
                        End If

                        cpChildNode = CreateElementsForIdentityField("engagement", cpIdString, cpNameString, cpAlternateKeyString)
                        parentNode.Add(cpChildNode)
                        cpChildNode = Nothing
                        ' The flag is set only after both header elements are added. If building
                        ' the engagement element throws, bypassmetadatacheck is already in the
                        ' container without a matching engagement element, and the Catch ends the
                        ' method.
                        engagementFlag = True
                    End If


                    ' Rule elements have no bypassmetadatacheck or engagement child of their own;
                    ' those exist only in the header written above.
                    cpNode = New XElement("engagementrequestprocessingrule")


                    'engrequestbillingruleid
                    cpChildNode = New XElement("engrequestbillingruleid")
                    ' The rule id passes through ValidatedId with both flags False, as the other
                    ' identifier fields in this file do.
                    cpChildNode.Value = ValidatedId(apiEngRequestProcessingRule.EngRequestBillingRuleId, False, False)
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'availtoenterprise
                    cpChildNode = New XElement("availtoenterprise")
                    cpChildNode.Value = apiEngRequestProcessingRule.AvailToEnterprise
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'availtoguest
                    cpChildNode = New XElement("availtoguest")
                    cpChildNode.Value = apiEngRequestProcessingRule.AvailtoGuest
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'billingrole
                    If DBNull2Nothing(apiEngRequestProcessingRule.BillingRole) IsNot Nothing Then
                        cpIdString = apiEngRequestProcessingRule.BillingRole.Id.ToString
                        cpNameString = apiEngRequestProcessingRule.BillingRole.Name.ToString
                        cpAlternateKeyString = apiEngRequestProcessingRule.BillingRole.AlternateName.ToString
                    Else
                        cpIdString = String.Empty
                        cpNameString = String.Empty
                        cpAlternateKeyString = String.Empty
                    End If
                    ' billingrole and fixedfee are the only identity triples inside a rule
                    ' element, and each is written with empty strings when its reference is
                    ' absent.
                    cpChildNode = CreateElementsForIdentityField("billingrole", cpIdString, cpNameString, cpAlternateKeyString)
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'createdbyid
                    cpChildNode = New XElement("createdbyid")
                    If DBNull2Nothing(apiEngRequestProcessingRule.CreatedBy) IsNot Nothing Then
                        cpChildNode.Value = ValidatedId(apiEngRequestProcessingRule.CreatedBy.ActionPerson.Id.ToString, False, False)
                    Else
                        cpChildNode.Value = ""
                    End If
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'fixedfee
                    If DBNull2Nothing(apiEngRequestProcessingRule.FixedFee) IsNot Nothing Then
                        cpIdString = apiEngRequestProcessingRule.FixedFee.Id.ToString
                        cpNameString = apiEngRequestProcessingRule.FixedFee.Name.ToString
                        cpAlternateKeyString = apiEngRequestProcessingRule.FixedFee.AlternateName.ToString
                    Else
                        cpIdString = String.Empty
                        cpNameString = String.Empty
                        cpAlternateKeyString = String.Empty
                    End If
                    cpChildNode = CreateElementsForIdentityField("fixedfee", cpIdString, cpNameString, cpAlternateKeyString)
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'requestbillingtype
                    cpChildNode = New XElement("requestbillingtype")
                    ' RequestBillingType and RequestType are written next to their description
                    ' fields without any conversion step, so the code value and the description
                    ' text sit side by side in each rule.
                    cpChildNode.Value = apiEngRequestProcessingRule.RequestBillingType
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'requestbillingtypedescription
                    cpChildNode = New XElement("requestbillingtypedescription")
                    cpChildNode.Value = apiEngRequestProcessingRule.RequestBillingTypeDescription
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'requesttype
                    cpChildNode = New XElement("requesttype")
                    cpChildNode.Value = apiEngRequestProcessingRule.RequestType
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'requesttypedescription
                    cpChildNode = New XElement("requesttypedescription")
                    cpChildNode.Value = apiEngRequestProcessingRule.RequestTypeDescription
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'slarequiredtoenterprise
                    cpChildNode = New XElement("slarequiredtoenterprise")
                    ' The SLA and availability values are written through implicit conversion to
                    ' String, so their text is the default VB rendering of the stored values.
                    cpChildNode.Value = apiEngRequestProcessingRule.SLARequiredToEnterprise
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'slarequiredtoguest
                    cpChildNode = New XElement("slarequiredtoguest")
                    cpChildNode.Value = apiEngRequestProcessingRule.SLARequiredToGuest
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'tracksla
                    cpChildNode = New XElement("tracksla")
                    cpChildNode.Value = apiEngRequestProcessingRule.TrackSLA
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'updatedbyid
                    cpChildNode = New XElement("updatedbyid")
                    If DBNull2Nothing(apiEngRequestProcessingRule.UpdatedBy) IsNot Nothing Then
                        cpChildNode.Value = ValidatedId(apiEngRequestProcessingRule.UpdatedBy.ActionPerson.Id.ToString, False, False)
                    Else
                        cpChildNode.Value = ""
                    End If
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    'action (requires same format as in Engagement attributes response file EngagementAttributeList.xml
                    cpChildNode = New XElement("action")
                    ' Every rule element gets the Delete action, matching the product and
                    ' projected-resource elements.
                    cpChildNode.Value = AlbezoAPIAction.Delete
                    cpNode.Add(cpChildNode)
                    cpChildNode = Nothing

                    ' After the loop the container holds the header followed by one element per
                    ' rule in list order. A failure part-way through keeps the rules already added
                    ' and drops the rest.
                    parentNode.Add(cpNode)
                    counter = counter + 1
                Next
            End If
        Catch ex1 As Exception
            ' The label identifies this section in the error, while the code -843 is shared with
            ' the other two routines.
            mCPEx.SetError(-843, "[Engagement Request Processing Rules]", True, "")
            ex.CopyError(ex1, True)
        Finally
            ' On every path the clone is merged back into mCPEx and its logs are written, so the
            ' FXINFO entry set at the start is passed to WriteLogs even when the routine fails.
            mCPEx.CopyError(ex, False)
            ex.WriteLogs(False)
            ex = Nothing
        End Try
    End Sub
#End Region

End Class
