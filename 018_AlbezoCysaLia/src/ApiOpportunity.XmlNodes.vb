' Turns an opportunity's child collections into XML. Each private routine takes the XmlDocument
' that creates the elements, a parent node from the caller, and a list. For each list item it
' appends one element whose lowercase child elements come in a fixed order. Nested references such
' as categories, roles and currencies are written as id/name/alternatename groups, the same shape
' the identity-list routine builds, and GetServicesNodes calls GetServicesFiscalPeriodsNodes for
' services that have a period distribution. Every routine works on a clone of the instance's
' mCPEx, catches exceptions without rethrowing them, and merges results back into mCPEx in
' Finally, so callers must check mCPEx to see whether a routine failed.
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.BusinessServices
Imports Albezo.Base.CommonServices.Enumerations
Imports Albezo.Base.UIBase
Imports Albezo.PPM.Shared

Partial Public Class ApiOpportunity
    Inherits APIEntityBase
    Implements IOpportunityBase

    ''' <summary>
    ''' Appends one element named sNodeName per Identity to itemsNodes, each holding id, name and
    ''' alternatename. itemsNodes must come from xmlDoc, since AppendChild rejects a node created by
    ''' another document. An empty list appends nothing. A Nothing list or item throws inside the
    ''' Try and ends as error -1411 on mCPEx.
    ''' </summary>
    Private Sub GetListOfIdentityNodes(ByVal xmlDoc As System.Xml.XmlDocument, ByVal itemsNodes As System.Xml.XmlNode, ByVal Items As List(Of Identity), ByVal sNodeName As String)
        ' The routine records its logs and error details on this clone and merges them into mCPEx
        ' only in Finally, on both the success and the failure path.
        Dim tmpEx As ApiException = mCPEx.Clone()
        ' New StackFrame() describes the frame of the method that creates it, so the clone is
        ' tagged with this routine as its source.
        tmpEx.SetSource(New StackFrame())
        Try
            tmpEx.SetLogs(CPLogLevelType.DebugSubStart, "Load list of identity collection.", "[GetListOfIdentityNodes]")

            Dim i As Integer
            For i = 0 To Items.Count - 1
                ' The item element is built detached and attached to the parent only at the end of
                ' the iteration. An item that throws midway therefore never reaches the output,
                ' while items appended before it stay there.
                Dim itemNode As System.Xml.XmlNode = xmlDoc.CreateElement(sNodeName)
                Dim subNode As System.Xml.XmlNode = xmlDoc.CreateElement("id")
                subNode.InnerText = Items(i).Id
                itemNode.AppendChild(subNode)
                ' Clearing the local drops only this variable's reference; the element stays owned
                ' by itemNode, and the variable is reused for the next child.
                subNode = Nothing

                subNode = xmlDoc.CreateElement("name")
                subNode.InnerText = Items(i).Name
                itemNode.AppendChild(subNode)
                subNode = Nothing

                subNode = xmlDoc.CreateElement("alternatename")
                subNode.InnerText = Items(i).AlternateName
                itemNode.AppendChild(subNode)
                subNode = Nothing

                ' Only sales-team entries get three extra elements with empty text, so their shape
                ' differs from other identity lists. The string comparison is case-sensitive, so a
                ' name such as "SalesTeam" gets no extra elements.
                If sNodeName = "salesteam" Then
                    subNode = xmlDoc.CreateElement("firstname")
                    subNode.InnerText = ""
                    itemNode.AppendChild(subNode)
                    subNode = Nothing

                    subNode = xmlDoc.CreateElement("lastname")
                    subNode.InnerText = ""
                    itemNode.AppendChild(subNode)
                    subNode = Nothing

                    subNode = xmlDoc.CreateElement("userdefinedid")
                    subNode.InnerText = ""
                    itemNode.AppendChild(subNode)
                    subNode = Nothing
                End If

                itemsNodes.AppendChild(itemNode)
            Next i
        Catch ex As Exception
            ' Any exception, such as a Nothing list or item, lands here and is not rethrown. The
            ' caller keeps whatever items were appended before the failure, mCPEx gets code -1411,
            ' and the clone takes the exception details.
            mCPEx.SetError(-1411, "", True, "")
            tmpEx.CopyError(ex, True)
        Finally
            ' Finally runs on success and failure alike, so the clone's logs and any error are
            ' copied back to the shared mCPEx and written out before the clone is released.
            mCPEx.CopyError(tmpEx, False)
            tmpEx.WriteLogs(False)
            tmpEx = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Appends one opportunityfixedfee element per fixed fee to ffNodes, in list order. Each holds
    ''' id, date, description, comments, capital, amount and action. Failures are reported through
    ''' mCPEx with code -943 rather than thrown.
    ''' </summary>
    Private Sub GetFixedFeesNodes(ByVal xmlDoc As System.Xml.XmlDocument, ByVal ffNodes As System.Xml.XmlNode, ByVal FixedFees As List(Of ApiOppFixedFee))
        Dim tmpEx As ApiException = mCPEx.Clone()
        tmpEx.SetSource(New StackFrame())
        Try
            tmpEx.SetLogs(CPLogLevelType.DebugSubStart, "Load fixed fee collection.", "[GetFixedFeesNodes]")

            Dim i As Integer
            For i = 0 To FixedFees.Count - 1
                Dim ffNode As System.Xml.XmlNode = xmlDoc.CreateElement("opportunityfixedfee")
                Dim subNode As System.Xml.XmlNode = xmlDoc.CreateElement("opportunityfixedfeeid")
                subNode.InnerText = FixedFees(i).OpportunityFixedFeeId
                ffNode.AppendChild(subNode)
                subNode = Nothing

                subNode = xmlDoc.CreateElement("fixedfeedate")
                ' FormatDateTime with ShortDate uses the current culture's short date pattern and
                ' drops the time. The same date can therefore come out as month/day/year on one
                ' machine and day/month/year on another, and whoever parses it must use the
                ' matching culture.
                subNode.InnerText = FormatDateTime(FixedFees(i).FixedFeeDate, DateFormat.ShortDate).ToString
                ffNode.AppendChild(subNode)
                subNode = Nothing

                subNode = xmlDoc.CreateElement("description")
                subNode.InnerText = FixedFees(i).Description
                ffNode.AppendChild(subNode)
                subNode = Nothing

                subNode = xmlDoc.CreateElement("comments")
                subNode.InnerText = FixedFees(i).Comments
                ffNode.AppendChild(subNode)
                subNode = Nothing

                subNode = xmlDoc.CreateElement("capital")
                subNode.InnerText = FixedFees(i).Capital.ToString
                ffNode.AppendChild(subNode)
                subNode = Nothing

                subNode = xmlDoc.CreateElement("fixedfeeamount")
                ' ToString is called with no format provider, so a decimal amount such as 1234.5
                ' is written with the current culture's decimal separator.
                subNode.InnerText = FixedFees(i).FixedFeeAmount.ToString
                ffNode.AppendChild(subNode)
                subNode = Nothing

                subNode = xmlDoc.CreateElement("action")
                ' Action is narrowed to Byte before ToString, so the element holds the numeric
                ' value rather than a name; an action with value 2 becomes "2". A value above 255
                ' raises an OverflowException, which ends the loop through the Catch.
                subNode.InnerText = CType(FixedFees(i).Action, Byte).ToString
                ffNode.AppendChild(subNode)
                subNode = Nothing

                ffNodes.AppendChild(ffNode)
            Next i
        Catch ex As Exception
            ' Fees appended before the exception stay under ffNodes, and the failing fee is
            ' missing because its element was never attached.
            mCPEx.SetError(-943, "", True, "")
            tmpEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(tmpEx, False)
            tmpEx.WriteLogs(False)
            tmpEx = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Appends one opportunityexpense element per expense to expNodes. Category and expense type
    ''' are nested id/name/alternatename groups, followed by date, quantity, unit cost, billable
    ''' flag, multiplier, capital, comments and action. Errors are recorded as -947 on mCPEx.
    ''' </summary>
    Private Sub GetExpensesNodes(ByVal xmlDoc As System.Xml.XmlDocument, ByVal expNodes As System.Xml.XmlNode, ByVal Expenses As List(Of ApiOppExpense))
        Dim tmpEx As ApiException = mCPEx.Clone()
        tmpEx.SetSource(New StackFrame())

        Try
            tmpEx.SetLogs(CPLogLevelType.DebugSubStart, "Load expense collection.", "[GetExpensesNodes]")

            Dim i As Integer
            For i = 0 To Expenses.Count - 1
                Dim expNode As System.Xml.XmlNode = xmlDoc.CreateElement("opportunityexpense")
                Dim subNode As System.Xml.XmlNode = xmlDoc.CreateElement("opportunityexpenseid")
                subNode.InnerText = Expenses(i).OpportunityExpenseId
                expNode.AppendChild(subNode)
                subNode = Nothing

                ' The category group is built on subNode, with subNode1 for its children, and
                ' attached to expNode only when complete. A Nothing Category throws at the Id
                ' access, so the whole expense is dropped and the loop stops.
                subNode = xmlDoc.CreateElement("category")
                Dim subNode1 As System.Xml.XmlNode = xmlDoc.CreateElement("id")
                subNode1.InnerText = Expenses(i).Category.Id.ToString()
                subNode.AppendChild(subNode1)
                subNode1 = Nothing

                subNode1 = xmlDoc.CreateElement("name")
                subNode1.InnerText = Expenses(i).Category.Name
                subNode.AppendChild(subNode1)
                subNode1 = Nothing

                subNode1 = xmlDoc.CreateElement("alternatename")
                subNode1.InnerText = Expenses(i).Category.AlternateName
                subNode.AppendChild(subNode1)
                subNode1 = Nothing

                expNode.AppendChild(subNode)
                subNode = Nothing

                ' Expense type reuses both variables and the same group layout as category.
                subNode = xmlDoc.CreateElement("expensetype")
                subNode1 = xmlDoc.CreateElement("id")
                subNode1.InnerText = Expenses(i).ExpenseType.Id.ToString()
                subNode.AppendChild(subNode1)
                subNode1 = Nothing

                subNode1 = xmlDoc.CreateElement("name")
                subNode1.InnerText = Expenses(i).ExpenseType.Name
                subNode.AppendChild(subNode1)
                subNode1 = Nothing

                subNode1 = xmlDoc.CreateElement("alternatename")
                subNode1.InnerText = Expenses(i).ExpenseType.AlternateName
                subNode.AppendChild(subNode1)
                subNode1 = Nothing

                expNode.AppendChild(subNode)
                subNode = Nothing

                ' As with fixed fees, the date uses the current culture's short date pattern with
                ' no time part.
                subNode = xmlDoc.CreateElement("expensedate")
                subNode.InnerText = FormatDateTime(Expenses(i).ExpenseDate, DateFormat.ShortDate).ToString
                expNode.AppendChild(subNode)
                subNode = Nothing

                subNode = xmlDoc.CreateElement("quantity")
                subNode.InnerText = Expenses(i).Quantity.ToString
                expNode.AppendChild(subNode)
                subNode = Nothing

                subNode = xmlDoc.CreateElement("unitcost")
                subNode.InnerText = Expenses(i).UnitCost.ToString
                expNode.AppendChild(subNode)
                subNode = Nothing

                subNode = xmlDoc.CreateElement("billable")
                subNode.InnerText = Expenses(i).Billable.ToString
                expNode.AppendChild(subNode)
                subNode = Nothing

                subNode = xmlDoc.CreateElement("expensemultiplier")
                subNode.InnerText = Expenses(i).ExpenseMultiplier.ToString
                expNode.AppendChild(subNode)
                subNode = Nothing

                subNode = xmlDoc.CreateElement("capital")
                subNode.InnerText = Expenses(i).Capital.ToString
                expNode.AppendChild(subNode)
                subNode = Nothing

                subNode = xmlDoc.CreateElement("comments")
                subNode.InnerText = Expenses(i).Comments
                expNode.AppendChild(subNode)
                subNode = Nothing

                subNode = xmlDoc.CreateElement("action")
                ' Written as the numeric Byte value, not a name, and it throws OverflowException
                ' above 255.
                subNode.InnerText = CType(Expenses(i).Action, Byte).ToString
                expNode.AppendChild(subNode)
                subNode = Nothing

                expNodes.AppendChild(expNode)
            Next i

        Catch ex As Exception
            ' Expenses appended before the failure remain under expNodes.
            mCPEx.SetError(-947, "", True, "")
            tmpEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(tmpEx, False)
            tmpEx.WriteLogs(False)
            tmpEx = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Appends one opportunityproduct element per product to prodNodes: a nested product
    ''' id/name/alternatename group, then date, quantity, cost, price, discount, adjusted price,
    ''' capital, comments, action and calculation base. Unlike the other routines it uses For Each,
    ''' so the Products list must not change while this runs, or the enumerator throws and the Catch
    ''' reports -984.
    ''' </summary>
    Private Sub GetProductsNodes(ByVal xmlDoc As System.Xml.XmlDocument, ByVal prodNodes As System.Xml.XmlNode, ByVal Products As List(Of ApiOppProduct))
        Dim tmpEx As ApiException = mCPEx.Clone()
        tmpEx.SetSource(New StackFrame())

        Try
            tmpEx.SetLogs(CPLogLevelType.DebugSubStart, "Load product collection.", "[GetProductsNodes]")

            ' These variables are declared once and rebound each iteration; each pass creates a
            ' fresh itemNode, so products already appended are not affected.
            Dim itemNode As System.Xml.XmlNode
            Dim subNode, subNode1 As System.Xml.XmlNode
            For Each prod As ApiOppProduct In Products
                itemNode = xmlDoc.CreateElement("opportunityproduct")
                subNode = xmlDoc.CreateElement("opportunitydetailid")
                subNode.InnerText = prod.OpportunityDetailId
                itemNode.AppendChild(subNode)
                subNode = Nothing

                subNode = xmlDoc.CreateElement("product")
                subNode1 = xmlDoc.CreateElement("id")
                subNode1.InnerText = prod.Product.Id.ToString()
                subNode.AppendChild(subNode1)
                subNode1 = Nothing

                subNode1 = xmlDoc.CreateElement("name")
                subNode1.InnerText = prod.Product.Name
                subNode.AppendChild(subNode1)
                subNode1 = Nothing

                subNode1 = xmlDoc.CreateElement("alternatename")
                subNode1.InnerText = prod.Product.AlternateName
                subNode.AppendChild(subNode1)
                subNode1 = Nothing

                itemNode.AppendChild(subNode)
                subNode = Nothing

                subNode = xmlDoc.CreateElement("detaildate")
                subNode.InnerText = FormatDateTime(prod.DetailDate, DateFormat.ShortDate).ToString
                itemNode.AppendChild(subNode)
                subNode = Nothing

                subNode = xmlDoc.CreateElement("qty")
                subNode.InnerText = prod.Qty.ToString
                itemNode.AppendChild(subNode)
                subNode = Nothing

                subNode = xmlDoc.CreateElement("cost")
                subNode.InnerText = prod.Cost.ToString
                itemNode.AppendChild(subNode)
                subNode = Nothing

                subNode = xmlDoc.CreateElement("price")
                subNode.InnerText = prod.Price.ToString
                itemNode.AppendChild(subNode)
                subNode = Nothing

                subNode = xmlDoc.CreateElement("discount")
                subNode.InnerText = prod.Discount.ToString
                itemNode.AppendChild(subNode)
                subNode = Nothing

                subNode = xmlDoc.CreateElement("adjustedprice")
                ' AdjustedPrice is written as stored and is not recomputed here from price and
                ' discount.
                subNode.InnerText = prod.AdjustedPrice.ToString
                itemNode.AppendChild(subNode)
                subNode = Nothing

                subNode = xmlDoc.CreateElement("capital")
                subNode.InnerText = prod.Capital.ToString
                itemNode.AppendChild(subNode)
                subNode = Nothing

                subNode = xmlDoc.CreateElement("comments")
                subNode.InnerText = prod.Comments
                itemNode.AppendChild(subNode)
                subNode = Nothing

                subNode = xmlDoc.CreateElement("action")
                ' Same numeric Byte encoding as the other collections' action elements.
                subNode.InnerText = CType(prod.Action, Byte).ToString
                itemNode.AppendChild(subNode)
                subNode = Nothing

                subNode = xmlDoc.CreateElement("calculationbase")
                ' Written as the lowercased text of its ToString, so a value printing as "Fixed"
                ' becomes "fixed". For an enum this is the member name, not the number used for
                ' action. ToLower follows the current culture's casing rules.
                subNode.InnerText = prod.CalculationBase.ToString().ToLower()
                itemNode.AppendChild(subNode)
                subNode = Nothing

                prodNodes.AppendChild(itemNode)
            Next

        Catch ex As Exception
            ' Products appended before the failure remain under prodNodes.
            mCPEx.SetError(-984, "", True, "")
            tmpEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(tmpEx, False)
            tmpEx.WriteLogs(False)
            tmpEx = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Appends one opportunityservice element per service to osNodes. Each holds action,
    ''' identifiers, rates, dates, effort, several nested id/name/alternatename groups, a derived
    ''' total and stored totals, flags, and, for services with periods, an fpdistribution child.
    ''' Errors are recorded on mCPEx as -1410.
    ''' </summary>
    Private Sub GetServicesNodes(ByVal xmlDoc As System.Xml.XmlDocument, ByVal osNodes As System.Xml.XmlNode, ByVal Services As List(Of ApiOppService))
        Dim tmpEx As ApiException = mCPEx.Clone()
        tmpEx.SetSource(New StackFrame())

        Try
            tmpEx.SetLogs(CPLogLevelType.DebugSubStart, "Load service collection.", "[GetServicesNodes]")

            Dim i As Integer
            For i = 0 To Services.Count - 1
                Dim osNode As System.Xml.XmlNode = xmlDoc.CreateElement("opportunityservice")
                Dim subNode As System.Xml.XmlNode = xmlDoc.CreateElement("action")
                ' Action is the first child here but the last in the other collections. The Byte
                ' cast followed by Int16 conversion still yields the plain number; 3 becomes "3".
                subNode.InnerText = Convert.ToInt16(CType(Services(i).Action, Byte)).ToString()
                osNode.AppendChild(subNode)
                subNode = Nothing

                subNode = xmlDoc.CreateElement("serviceid")
                subNode.InnerText = Services(i).ServiceId
                osNode.AppendChild(subNode)
                subNode = Nothing

                ' Each nested group throws if its reference, here BillingRole, is Nothing. That
                ' drops the whole service element and stops the loop.
                subNode = xmlDoc.CreateElement("billingrole")
                Dim subNode1 As System.Xml.XmlNode = xmlDoc.CreateElement("id")
                subNode1.InnerText = Services(i).BillingRole.Id
                subNode.AppendChild(subNode1)
                subNode1 = Nothing

                subNode1 = xmlDoc.CreateElement("name")
                subNode1.InnerText = Services(i).BillingRole.Name
                subNode.AppendChild(subNode1)
                subNode1 = Nothing

                subNode1 = xmlDoc.CreateElement("alternatename")
                subNode1.InnerText = Services(i).BillingRole.AlternateName
                subNode.AppendChild(subNode1)
                subNode1 = Nothing

                osNode.AppendChild(subNode)
                subNode = Nothing

                subNode = xmlDoc.CreateElement("standardbillingrate")
                subNode.InnerText = Services(i).StandardBillingRate.ToString
                osNode.AppendChild(subNode)
                subNode = Nothing

                subNode = xmlDoc.CreateElement("negotiatedbillingrate")
                subNode.InnerText = Services(i).NegotiatedBillingRate.ToString
                osNode.AppendChild(subNode)
                subNode = Nothing

                subNode = xmlDoc.CreateElement("standardcostrate")
                subNode.InnerText = Services(i).StandardCostRate.ToString
                osNode.AppendChild(subNode)
                subNode = Nothing

                subNode = xmlDoc.CreateElement("negotiatedcostrate")
                subNode.InnerText = Services(i).NegotiatedCostRate.ToString
                osNode.AppendChild(subNode)
                subNode = Nothing

                subNode = xmlDoc.CreateElement("startdate")
                ' Start and end dates are written independently; nothing here checks that the end
                ' is not before the start.
                subNode.InnerText = FormatDateTime(Services(i).StartDate, DateFormat.ShortDate).ToString
                osNode.AppendChild(subNode)
                subNode = Nothing

                subNode = xmlDoc.CreateElement("enddate")
                subNode.InnerText = FormatDateTime(Services(i).EndDate, DateFormat.ShortDate).ToString
                osNode.AppendChild(subNode)
                subNode = Nothing

                subNode = xmlDoc.CreateElement("estimatedtime")
                subNode.InnerText = Services(i).EstimatedTime.ToString
                osNode.AppendChild(subNode)
                subNode = Nothing

                subNode = xmlDoc.CreateElement("osfunction")
                subNode1 = xmlDoc.CreateElement("id")
                subNode1.InnerText = Services(i).OSFunction.Id
                subNode.AppendChild(subNode1)
                subNode1 = Nothing

                subNode1 = xmlDoc.CreateElement("name")
                subNode1.InnerText = Services(i).OSFunction.Name
                subNode.AppendChild(subNode1)
                subNode1 = Nothing

                subNode1 = xmlDoc.CreateElement("alternatename")
                subNode1.InnerText = Services(i).OSFunction.AlternateName
                subNode.AppendChild(subNode1)
                subNode1 = Nothing

                osNode.AppendChild(subNode)
                subNode = Nothing

                subNode = xmlDoc.CreateElement("resource")
                subNode1 = xmlDoc.CreateElement("id")
                subNode1.InnerText = Services(i).Resource.Id
                subNode.AppendChild(subNode1)
                subNode1 = Nothing

                subNode1 = xmlDoc.CreateElement("name")
                subNode1.InnerText = Services(i).Resource.Name
                subNode.AppendChild(subNode1)
                subNode1 = Nothing

                subNode1 = xmlDoc.CreateElement("alternatename")
                subNode1.InnerText = Services(i).Resource.AlternateName
                subNode.AppendChild(subNode1)
                subNode1 = Nothing

                osNode.AppendChild(subNode)
                subNode = Nothing

                subNode = xmlDoc.CreateElement("cost")
                subNode.InnerText = Services(i).Cost.ToString
                osNode.AppendChild(subNode)
                subNode = Nothing

                subNode = xmlDoc.CreateElement("totalcost")
                ' totalcost is computed here rather than read from the service: estimated time
                ' times negotiated cost rate, converted to Decimal. For 12.5 hours at a rate of 80
                ' it gives 1000. It can therefore differ from the stored cost written just above.
                subNode.InnerText = Convert.ToDecimal(Services(i).EstimatedTime * Services(i).NegotiatedCostRate).ToString
                osNode.AppendChild(subNode)
                subNode = Nothing

                subNode = xmlDoc.CreateElement("servicetotal")
                subNode.InnerText = Services(i).ServiceTotal.ToString
                osNode.AppendChild(subNode)
                subNode = Nothing

                subNode = xmlDoc.CreateElement("iscapital")
                subNode.InnerText = Services(i).IsCapital.ToString
                osNode.AppendChild(subNode)
                subNode = Nothing

                subNode = xmlDoc.CreateElement("resourcecostrate")
                subNode.InnerText = Services(i).ResourceCostRate.ToString
                osNode.AppendChild(subNode)
                subNode = Nothing

                subNode = xmlDoc.CreateElement("rolecostrate")
                subNode.InnerText = Services(i).RoleCostRate.ToString
                osNode.AppendChild(subNode)
                subNode = Nothing

                subNode = xmlDoc.CreateElement("billingoffice")
                subNode1 = xmlDoc.CreateElement("id")
                subNode1.InnerText = Services(i).BillingOffice.Id
                subNode.AppendChild(subNode1)
                subNode1 = Nothing

                subNode1 = xmlDoc.CreateElement("name")
                subNode1.InnerText = Services(i).BillingOffice.Name
                subNode.AppendChild(subNode1)
                subNode1 = Nothing

                subNode1 = xmlDoc.CreateElement("alternatename")
                subNode1.InnerText = Services(i).BillingOffice.AlternateName
                subNode.AppendChild(subNode1)
                subNode1 = Nothing

                osNode.AppendChild(subNode)
                subNode = Nothing

                ' The BO-prefixed rates and currency are written as stored, next to the plain
                ' rates; no conversion between them happens here.
                subNode = xmlDoc.CreateElement("bobillingrate")
                subNode.InnerText = Services(i).BOBillingRate.ToString
                osNode.AppendChild(subNode)
                subNode = Nothing

                subNode = xmlDoc.CreateElement("borolecostrate")
                subNode.InnerText = Services(i).BORoleCostRate.ToString
                osNode.AppendChild(subNode)
                subNode = Nothing

                subNode = xmlDoc.CreateElement("boresourcecostrate")
                subNode.InnerText = Services(i).BOResourceCostRate.ToString
                osNode.AppendChild(subNode)
                subNode = Nothing

                subNode = xmlDoc.CreateElement("bobillingcurrency")
                subNode1 = xmlDoc.CreateElement("id")
                subNode1.InnerText = Services(i).BOBillingCurrency.Id
                subNode.AppendChild(subNode1)
                subNode1 = Nothing

                subNode1 = xmlDoc.CreateElement("name")
                subNode1.InnerText = Services(i).BOBillingCurrency.Name
                subNode.AppendChild(subNode1)
                subNode1 = Nothing

                subNode1 = xmlDoc.CreateElement("alternatename")
                subNode1.InnerText = Services(i).BOBillingCurrency.AlternateName
                subNode.AppendChild(subNode1)
                subNode1 = Nothing

                osNode.AppendChild(subNode)
                subNode = Nothing

                subNode = xmlDoc.CreateElement("discount")
                subNode.InnerText = Services(i).Discount.ToString
                osNode.AppendChild(subNode)
                subNode = Nothing

                subNode = xmlDoc.CreateElement("fixedfee")
                subNode1 = xmlDoc.CreateElement("id")
                subNode1.InnerText = Services(i).FixedFee.Id
                subNode.AppendChild(subNode1)
                subNode1 = Nothing

                subNode1 = xmlDoc.CreateElement("name")
                subNode1.InnerText = Services(i).FixedFee.Name
                subNode.AppendChild(subNode1)
                subNode1 = Nothing

                subNode1 = xmlDoc.CreateElement("alternatename")
                subNode1.InnerText = Services(i).FixedFee.AlternateName
                subNode.AppendChild(subNode1)
                subNode1 = Nothing

                osNode.AppendChild(subNode)
                subNode = Nothing

                subNode = xmlDoc.CreateElement("isfixedfee")
                ' CStr gives the flag's text form, so a Boolean becomes "True" or "False", with
                ' the capital letter kept, unlike calculationbase.
                subNode.InnerText = CStr(Services(i).IsFixedFee)
                osNode.AppendChild(subNode)
                subNode = Nothing

                subNode = xmlDoc.CreateElement("comments")
                subNode.InnerText = Services(i).Comments
                osNode.AppendChild(subNode)
                subNode = Nothing

                subNode = xmlDoc.CreateElement("calculationbase")
                subNode.InnerText = Services(i).CalculationBase.ToString().ToLower()
                osNode.AppendChild(subNode)
                subNode = Nothing

                ' The distribution is nested only when the list exists and has entries, so a
                ' service with no periods gets no fpdistribution element at all, not an empty one.
                ' The Nothing test must come first, because AndAlso then skips the Count access.
                If Services(i).FPDistribution IsNot Nothing AndAlso Services(i).FPDistribution.Count > 0 Then
                    ' A failure inside the fiscal-period routine is caught there. This loop
                    ' continues and the service is still appended, just without its distribution;
                    ' only mCPEx shows the error.
                    GetServicesFiscalPeriodsNodes(xmlDoc, osNode, Services(i).FPDistribution)
                End If

                osNodes.AppendChild(osNode)
            Next
        Catch ex As Exception
            ' Services appended before the failure remain under osNodes.
            mCPEx.SetError(-1410, "", True, "")
            tmpEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(tmpEx, False)
            tmpEx.WriteLogs(False)
            tmpEx = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Wraps all fiscal periods of one service in a single fpdistribution element and appends it to
    ''' ffNode, which is the service element when called from GetServicesNodes. Each fp child holds
    ''' effort, rates, amounts, margin, three dates and the delete flag. Errors use the same -1410
    ''' code as GetServicesNodes, so the code alone does not tell which of the two failed.
    ''' </summary>
    Private Sub GetServicesFiscalPeriodsNodes(ByVal xmlDoc As System.Xml.XmlDocument, ByVal ffNode As System.Xml.XmlNode, ByVal fiscalPeriods As List(Of ApiOppServiceFiscalPeriod))
        Dim tmpEx As ApiException = mCPEx.Clone()
        tmpEx.SetSource(New StackFrame())

        Try
            tmpEx.SetLogs(CPLogLevelType.DebugSubStart, "Load service fiscal period collection.", "[GetServicesFiscalPeriodsNodes]")
            Dim i As Integer
            Dim fpNode As System.Xml.XmlNode
            Dim subNode As System.Xml.XmlNode
            ' The wrapper is created before the loop but attached only after it, so an exception
            ' partway through leaves the service with no fpdistribution at all, never a partial
            ' one.
            Dim fpDistributionList As System.Xml.XmlNode = xmlDoc.CreateElement("fpdistribution")

            ' Called with an empty list, this would still attach an empty fpdistribution;
            ' GetServicesNodes avoids that by checking Count first.
            For i = 0 To fiscalPeriods.Count - 1

                fpNode = xmlDoc.CreateElement("fp")
                subNode = xmlDoc.CreateElement("effort")
                subNode.InnerText = fiscalPeriods(i).Effort.ToString
                fpNode.AppendChild(subNode)
                subNode = Nothing

                subNode = xmlDoc.CreateElement("billingrate")
                subNode.InnerText = fiscalPeriods(i).BillingRate.ToString
                fpNode.AppendChild(subNode)
                subNode = Nothing

                subNode = xmlDoc.CreateElement("costrate")
                subNode.InnerText = fiscalPeriods(i).CostRate.ToString
                fpNode.AppendChild(subNode)
                subNode = Nothing

                subNode = xmlDoc.CreateElement("billingamount")
                subNode.InnerText = fiscalPeriods(i).BillingAmount.ToString
                fpNode.AppendChild(subNode)
                subNode = Nothing

                subNode = xmlDoc.CreateElement("costamount")
                subNode.InnerText = fiscalPeriods(i).CostAmount.ToString
                fpNode.AppendChild(subNode)
                subNode = Nothing

                ' Margin, like the amounts, is written as stored and is not derived here from the
                ' billing and cost amounts.
                subNode = xmlDoc.CreateElement("margin")
                subNode.InnerText = fiscalPeriods(i).Margin.ToString
                fpNode.AppendChild(subNode)
                subNode = Nothing

                ' startdate, fpstartdate and fpenddate all use the culture-dependent short date
                ' format of the other routines.
                subNode = xmlDoc.CreateElement("startdate")
                subNode.InnerText = FormatDateTime(fiscalPeriods(i).StartDate, DateFormat.ShortDate).ToString
                fpNode.AppendChild(subNode)
                subNode = Nothing

                subNode = xmlDoc.CreateElement("fpstartdate")
                subNode.InnerText = FormatDateTime(fiscalPeriods(i).FPStartDate, DateFormat.ShortDate).ToString
                fpNode.AppendChild(subNode)
                subNode = Nothing

                subNode = xmlDoc.CreateElement("fpenddate")
                subNode.InnerText = FormatDateTime(fiscalPeriods(i).FPEndDate, DateFormat.ShortDate).ToString
                fpNode.AppendChild(subNode)
                subNode = Nothing

                subNode = xmlDoc.CreateElement("delete")
                ' Written through ToString, so a Boolean flag appears as "True" or "False".
                subNode.InnerText = fiscalPeriods(i).Delete.ToString
                fpNode.AppendChild(subNode)
                subNode = Nothing

                fpDistributionList.AppendChild(fpNode)
            Next

            ' Attaching here happens only when every period was built without an exception.
            ffNode.AppendChild(fpDistributionList)
        Catch ex As Exception
            ' After this, the caller's loop goes on with the next service.
            mCPEx.SetError(-1410, "", True, "")
            tmpEx.CopyError(ex, True)
        Finally
            ' As in the other routines, the clone's logs and error state are merged into mCPEx
            ' whether or not the loop failed.
            mCPEx.CopyError(tmpEx, False)
            tmpEx.WriteLogs(False)
            tmpEx = Nothing
        End Try
    End Sub

End Class
