Option Explicit On
Imports Albezo.AlertCode
Imports system.xml
Imports System.Xml.Linq
Imports System.Xml.XPath
Imports Albezo.Base.BusinessBase
Imports Albezo.Base.BusinessService
Imports Albezo.CysaLia.Validation
Imports Albezo.Base.CommonServices.Enumerations
Imports Albezo.Base.BusinessObjects

Partial Public Class ApiEngagement
    Inherits APIEntityBase
    Implements IEngagementBase

#Region "Internal ids"

    ''' <summary>
    ''' Writes internal ids, looked up beforehand, into the incoming engagement XML next to the
    ''' names the caller sent. Each row of dsIds.Tables(0) carries a "tagname" of the form
    ''' "object.field" and an "id". Rows for repeating sub-records also carry a "subitemid". For
    ''' example, tagname "EngagementBillingRate.Resource" with subitemid "2" and id "42" puts
    ''' &lt;id&gt;42&lt;/id&gt; inside the &lt;resource&gt; of the &lt;engagementbillingrate&gt;
    ''' whose &lt;index&gt; is 2. Rows are applied in table order, so when two rows target the
    ''' same element the later id is the one kept. After the rows, a &lt;udf&gt; element, if
    ''' present, is rewritten from descriptions to codes. Problems are reported as warnings and
    ''' errors on mCPEx, never through a return value.
    ''' </summary>
    Private Sub SetInternalIds(ByVal dsIds As DataSet, ByRef xmlNode As XElement)
        ' Warnings and errors from this pass are collected on CPEx and handed to mCPEx only in
        ' the Finally block. They therefore reach mCPEx even when an exception ends the pass
        ' early.
        Dim CPEx As ApiException = mCPEx.Clone
        ' _Id is overwritten at the top of every row, before any Case reads it. A value from an
        ' earlier row therefore never reaches a later write. Its String.Empty start only matters
        ' when the loop does not run, and then nothing reads it.
        Dim _Id As String = String.Empty
        ' _name first holds the whole lower-cased tagname, then only the field part after the
        ' split. Everything from the split on sees the field part alone, including both warning
        ' texts.
        Dim _name As String = String.Empty
        ' _ObjName selects the outer Select Case branch. An empty object part, as in the tagname
        ' ".customer", matches no Case label, so that row changes nothing and reports nothing.
        Dim _ObjName As String = String.Empty
        ' _SubItemId is read only inside Cases that look up a repeating entry, and each reads it
        ' fresh before building its XPath. A value left from an earlier row never reaches a later
        ' query. Single sub-objects and wrapper-level fields never read the subitemid column at
        ' all.
        Dim _SubItemId As String = String.Empty
        ' The row index is a Short, so the last row index must fit in one (at most 32,767).
        Dim nt As Short
        ' xSubNode only ever holds an element built in the current Case, either a new <id> or a
        ' new named element such as <crgl>, just before it is added to the tree.
        Dim xSubNode As XElement
        ' xTarget is shared by every Case. Engagement-level fields put the reference element in it
        ' in their add branch. Indexed sub-records put the matched entry in it and reach its
        ' children by name.
        Dim xTarget As XElement
        ' Stays Nothing unless the request has an <additionalinfo> element.
        Dim filter As System.Xml.XmlNode = Nothing
        ' If xmlNode is Nothing, the first Element call on it throws a NullReferenceException
        ' inside this Try, even when dsIds has no rows, because the udf test also calls Element.
        ' The exception is recorded on CPEx and is not raised to the caller.
        Try
            ' A missing or empty dataset skips straight to the UDF step. Only the first table
            ' is read, and it must have "tagname" and "id" columns. Sub-record rows also need
            ' "subitemid", or the row lookup throws.
            If (Not dsIds Is Nothing) AndAlso dsIds.Tables.Count > 0 AndAlso _
                dsIds.Tables(0).Rows.Count > 0 Then
                ' Rows are read by position through Rows(nt), and the table is not changed inside
                ' the loop. The end value Rows.Count - 1 is taken once, when the loop starts. With
                ' one row the loop runs once, for nt = 0.
                For nt = 0 To dsIds.Tables(0).Rows.Count - 1
                    ' Lower-casing lets the object and field parts match the lowercase Case
                    ' labels whatever case the lookup returns. The element names in the XML
                    ' are not lower-cased, and Element and XPath compare names exactly, so
                    ' they must already be lowercase.
                    _name = (dsIds.Tables(0).Rows(nt)("tagname")).ToString.ToLower
                    ' A tagname must contain at least one dot. Without one, str(1) throws, the
                    ' Catch records it, and every remaining row and the UDF step are skipped.
                    ' Any part after a second dot is ignored: "a.b.c" is read as object "a"
                    ' and field "b".
                    Dim str() As String = _name.Split(CChar("."))
                    ' Worked example: "Engagement.BillingCurrency" lower-cases to
                    ' "engagement.billingcurrency" and splits into {"engagement",
                    ' "billingcurrency"}. str(0) is then "engagement", which picks the outer Case.
                    _ObjName = str(0)
                    ' str(1) picks the inner Case. A tagname that ends in a dot, such as
                    ' "engagement.", leaves an empty field part, which matches no inner Case
                    ' label, so the row is dropped without a warning.
                    _name = str(1)
                    ' The id is used exactly as the lookup returned it, with no lower-casing,
                    ' and written into the XML unchanged.
                    _Id = (dsIds.Tables(0).Rows(nt)("id")).ToString
                    ' "multirow" and "norow" are markers from the lookup, not ids. The row is
                    ' skipped after the warning, so the XML keeps only the name the caller
                    ' sent and gets no id for that field. The loop carries on with the next
                    ' row either way.
                    If _Id = "multirow" Then
                        ' The message names only the lower-cased field part, so the same field
                        ' under two different objects gives identical text.
                        CPEx.SetWarnings(ECPWarning.Api_ObjectInfo_MultipleMatch, "Can't get internal id for [" & _name & "] because duplicate name/userdefinedid exists in Albezo")
                        ' Continue For jumps straight to Next, so the two reset lines at the
                        ' bottom of the loop are skipped for this row. Neither variable was
                        ' touched for it, so nothing is left half set.
                        Continue For
                    ElseIf _Id = "norow" Then
                        ' The markers are compared with the id exactly as returned, before any
                        ' lower-casing, so only these two lowercase spellings are recognised. Any
                        ' other text, for example "NoRow", goes on to the Select Case as if it
                        ' were a real id.
                        CPEx.SetWarnings(ECPWarning.Api_ObjectInfo_NotFound, "Can't get internal id for [" & _name & "] because name/userdefinedid doesn't exist in Albezo")
                        ' Both marker branches add a warning only, never an error. A request with
                        ' several unresolved names still has all its other rows applied in the
                        ' same pass.
                        Continue For
                    End If

                    ' An object or field with no matching Case falls through both Select
                    ' blocks. Such a row has no effect and raises no warning.
                    Select Case _ObjName
                        ' Every field in this branch is found with Element, which returns only the
                        ' first direct child of xmlNode with that exact name. A second sibling of
                        ' the same name, or one nested deeper, is never reached.
                        Case "engagement"
                            ' Fields of the engagement itself are direct children of xmlNode.
                            ' Each follows the same steps. It is skipped if the caller did not
                            ' send the element. It gets a new <id> child if it has none.
                            ' Otherwise its existing <id> is overwritten, so a looked-up id
                            ' always replaces an id the caller sent alongside the name.
                            Select Case _name
                                ' Worked example: a row with tagname "Engagement.Customer" and id
                                ' "1001" turns <customer><name>X</name></customer> into
                                ' <customer><name>X</name><id>1001</id></customer>. If the
                                ' <customer> already held <id>7</id>, that 7 becomes 1001.
                                Case "customer"
                                    ' A reference is never created here: when the caller sent
                                    ' no <customer>, the looked-up id is dropped.
                                    If xmlNode.Element("customer") Is Nothing Then Continue For
                                    ' Element("id") looks only at direct children of <customer>.
                                    ' An <id> nested one level deeper does not count as present,
                                    ' so a new <id> is still added beside the caller's children.
                                    If xmlNode.Element("customer").Element("id") Is Nothing Then
                                        ' The add branch looks <customer> up again and keeps it in
                                        ' xTarget. The lookup returns the same first <customer>
                                        ' that passed the test above, so that element is the one
                                        ' that gets the child.
                                        xTarget = xmlNode.Element("customer")
                                        xSubNode = New XElement("id")
                                        ' Setting Value stores the id as text. Characters such as
                                        ' < or & in an id are escaped when the XML is written out
                                        ' and are not read as markup.
                                        xSubNode.Value = _Id
                                        ' Add appends the new <id> as the last child of
                                        ' <customer>, after every child the caller sent.
                                        xTarget.Add(xSubNode)
                                    Else
                                        ' Setting Value on an existing <id> replaces all of its
                                        ' content with one text node. Any child elements the
                                        ' caller put inside <id> are removed along with the old
                                        ' text.
                                        xmlNode.Element("customer").Element("id").Value = _Id
                                    End If

                                ' A row tagged "engagement.altexpenseapprover" with id "55" gives
                                ' <altexpenseapprover> an <id>55</id>. Select Case compares whole
                                ' strings, so this label never catches
                                ' "delegatealtexpenseapprover", which has its own Case further
                                ' down.
                                Case "altexpenseapprover"
                                    If xmlNode.Element("altexpenseapprover") Is Nothing Then Continue For
                                    If xmlNode.Element("altexpenseapprover").Element("id") Is Nothing Then
                                        xTarget = xmlNode.Element("altexpenseapprover")
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Add(xSubNode)
                                    Else
                                        xmlNode.Element("altexpenseapprover").Element("id").Value = _Id
                                    End If

                                ' "alttimeapprover", "timeapprover" and "delegatealttimeapprover"
                                ' are three separate labels. Each fills only its own element, and
                                ' a row for one of them never writes into the others.
                                Case "alttimeapprover"
                                    If xmlNode.Element("alttimeapprover") Is Nothing Then Continue For
                                    If xmlNode.Element("alttimeapprover").Element("id") Is Nothing Then
                                        xTarget = xmlNode.Element("alttimeapprover")
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Add(xSubNode)
                                    Else
                                        xmlNode.Element("alttimeapprover").Element("id").Value = _Id
                                    End If

                                ' Worked example: "engagement.associatedengagement" with id "900"
                                ' turns
                                ' <associatedengagement><name>X</name></associatedengagement> into
                                ' the same element with <id>900</id> appended. No comparison is
                                ' made against any other engagement id in the request.
                                Case "associatedengagement"
                                    If xmlNode.Element("associatedengagement") Is Nothing Then Continue For
                                    If xmlNode.Element("associatedengagement").Element("id") Is Nothing Then
                                        xTarget = xmlNode.Element("associatedengagement")
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Add(xSubNode)
                                    Else
                                        xmlNode.Element("associatedengagement").Element("id").Value = _Id
                                    End If

                                ' An empty <associatedworkgroup/> sent by the caller still counts
                                ' as present. It becomes
                                ' <associatedworkgroup><id>…</id></associatedworkgroup>. Only a
                                ' wholly missing element makes the row drop out.
                                Case "associatedworkgroup"
                                    If xmlNode.Element("associatedworkgroup") Is Nothing Then Continue For
                                    If xmlNode.Element("associatedworkgroup").Element("id") Is Nothing Then
                                        xTarget = xmlNode.Element("associatedworkgroup")
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Add(xSubNode)
                                    Else
                                        xmlNode.Element("associatedworkgroup").Element("id").Value = _Id
                                    End If

                                ' This is the engagement's own billing office. Rows tagged
                                ' "engagementbillingrate.billingoffice" or
                                ' "engagementprojectedresource.billingoffice" take their own outer
                                ' branches and never touch this element.
                                Case "billingoffice"
                                    If xmlNode.Element("billingoffice") Is Nothing Then Continue For
                                    If xmlNode.Element("billingoffice").Element("id") Is Nothing Then
                                        xTarget = xmlNode.Element("billingoffice")
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Add(xSubNode)
                                    Else
                                        xmlNode.Element("billingoffice").Element("id").Value = _Id
                                    End If

                                ' Element matches the exact name, so <billtoworklocationgroup> and
                                ' <billtoworklocation> are separate targets. A lookup for one
                                ' never finds the other, although one name begins with the other.
                                Case "billtoworklocationgroup"
                                    If xmlNode.Element("billtoworklocationgroup") Is Nothing Then Continue For
                                    If xmlNode.Element("billtoworklocationgroup").Element("id") Is Nothing Then
                                        xTarget = xmlNode.Element("billtoworklocationgroup")
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Add(xSubNode)
                                    Else
                                        xmlNode.Element("billtoworklocationgroup").Element("id").Value = _Id
                                    End If

                                ' A row with id "12" for "engagement.billtoworklocation" puts
                                ' <id>12</id> under <billtoworklocation> and leaves
                                ' <billtoworklocationgroup> as the caller sent it.
                                Case "billtoworklocation"
                                    If xmlNode.Element("billtoworklocation") Is Nothing Then Continue For
                                    If xmlNode.Element("billtoworklocation").Element("id") Is Nothing Then
                                        xTarget = xmlNode.Element("billtoworklocation")
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Add(xSubNode)
                                    Else
                                        xmlNode.Element("billtoworklocation").Element("id").Value = _Id
                                    End If

                                ' Worked example: two rows both tagged "engagement.costcenter",
                                ' with ids "3" then "4". The first adds <id>3</id>, and the second
                                ' finds that <id> and overwrites it, leaving <id>4</id>.
                                Case "costcenter"
                                    If xmlNode.Element("costcenter") Is Nothing Then Continue For
                                    If xmlNode.Element("costcenter").Element("id") Is Nothing Then
                                        xTarget = xmlNode.Element("costcenter")
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Add(xSubNode)
                                    Else
                                        xmlNode.Element("costcenter").Element("id").Value = _Id
                                    End If

                                ' When the caller sends several <additionalcontact> siblings,
                                ' every row for this field resolves to the first one. Each row
                                ' overwrites that element's <id>, and the later siblings keep only
                                ' their names.
                                Case "additionalcontact"
                                    If xmlNode.Element("additionalcontact") Is Nothing Then Continue For
                                    If xmlNode.Element("additionalcontact").Element("id") Is Nothing Then
                                        xTarget = xmlNode.Element("additionalcontact")
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Add(xSubNode)
                                    Else
                                        xmlNode.Element("additionalcontact").Element("id").Value = _Id
                                    End If

                                ' The delegate alternate expense approver is filled only when the
                                ' caller sent <delegatealtexpenseapprover> directly under the
                                ' engagement. Its id is independent of the <altexpenseapprover>
                                ' filled above.
                                Case "delegatealtexpenseapprover"
                                    If xmlNode.Element("delegatealtexpenseapprover") Is Nothing Then Continue For
                                    If xmlNode.Element("delegatealtexpenseapprover").Element("id") Is Nothing Then
                                        xTarget = xmlNode.Element("delegatealtexpenseapprover")
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Add(xSubNode)
                                    Else
                                        xmlNode.Element("delegatealtexpenseapprover").Element("id").Value = _Id
                                    End If

                                ' Example: id "8" for "engagement.delegateexpenseapprover" adds
                                ' <id>8</id> inside <delegateexpenseapprover>. If that element
                                ' already had <id>, only its text changes.
                                Case "delegateexpenseapprover"
                                    If xmlNode.Element("delegateexpenseapprover") Is Nothing Then Continue For
                                    If xmlNode.Element("delegateexpenseapprover").Element("id") Is Nothing Then
                                        xTarget = xmlNode.Element("delegateexpenseapprover")
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Add(xSubNode)
                                    Else
                                        xmlNode.Element("delegateexpenseapprover").Element("id").Value = _Id
                                    End If

                                ' As with the other delegate fields, the label must match the
                                ' whole lower-cased field part. "delegatealttimeapprover" does not
                                ' fall into the "alttimeapprover" Case, nor the other way round.
                                Case "delegatealttimeapprover"
                                    If xmlNode.Element("delegatealttimeapprover") Is Nothing Then Continue For
                                    If xmlNode.Element("delegatealttimeapprover").Element("id") Is Nothing Then
                                        xTarget = xmlNode.Element("delegatealttimeapprover")
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Add(xSubNode)
                                    Else
                                        xmlNode.Element("delegatealttimeapprover").Element("id").Value = _Id
                                    End If

                                ' The delegate time approver gets its id the same way. A row for
                                ' it never changes <timeapprover> or <alttimeapprover>.
                                Case "delegatetimeapprover"
                                    If xmlNode.Element("delegatetimeapprover") Is Nothing Then Continue For
                                    If xmlNode.Element("delegatetimeapprover").Element("id") Is Nothing Then
                                        xTarget = xmlNode.Element("delegatetimeapprover")
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Add(xSubNode)
                                    Else
                                        xmlNode.Element("delegatetimeapprover").Element("id").Value = _Id
                                    End If

                                ' Example: "Engagement.EngagementManager" with id "301"
                                ' lower-cases to "engagement.engagementmanager", lands here, and
                                ' leaves <engagementmanager> holding <id>301</id> after the
                                ' caller's children.
                                Case "engagementmanager"
                                    If xmlNode.Element("engagementmanager") Is Nothing Then Continue For
                                    If xmlNode.Element("engagementmanager").Element("id") Is Nothing Then
                                        xTarget = xmlNode.Element("engagementmanager")
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Add(xSubNode)
                                    Else
                                        xmlNode.Element("engagementmanager").Element("id").Value = _Id
                                    End If

                                ' "expenseapprover" is matched as a whole string, separate from
                                ' "altexpenseapprover", "delegateexpenseapprover" and
                                ' "delegatealtexpenseapprover". Each has its own element.
                                Case "expenseapprover"
                                    If xmlNode.Element("expenseapprover") Is Nothing Then Continue For
                                    If xmlNode.Element("expenseapprover").Element("id") Is Nothing Then
                                        xTarget = xmlNode.Element("expenseapprover")
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Add(xSubNode)
                                    Else
                                        xmlNode.Element("expenseapprover").Element("id").Value = _Id
                                    End If

                                ' The internal contact is filled only at engagement level. No
                                ' sub-record Case in this method handles an "internalcontact"
                                ' field.
                                Case "internalcontact"
                                    If xmlNode.Element("internalcontact") Is Nothing Then Continue For
                                    If xmlNode.Element("internalcontact").Element("id") Is Nothing Then
                                        xTarget = xmlNode.Element("internalcontact")
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Add(xSubNode)
                                    Else
                                        xmlNode.Element("internalcontact").Element("id").Value = _Id
                                    End If

                                ' A row for the invoice format whose id came back as "norow" never
                                ' reaches this Case. The warning branch above has already skipped
                                ' it, so <invoiceformat> keeps only what the caller sent.
                                Case "invoiceformat"
                                    If xmlNode.Element("invoiceformat") Is Nothing Then Continue For
                                    If xmlNode.Element("invoiceformat").Element("id") Is Nothing Then
                                        xTarget = xmlNode.Element("invoiceformat")
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Add(xSubNode)
                                    Else
                                        xmlNode.Element("invoiceformat").Element("id").Value = _Id
                                    End If

                                ' Example: id "4" for "engagement.lineofbusiness" turns
                                ' <lineofbusiness><name>X</name></lineofbusiness> into
                                ' <lineofbusiness><name>X</name><id>4</id></lineofbusiness>.
                                Case "lineofbusiness"
                                    If xmlNode.Element("lineofbusiness") Is Nothing Then Continue For
                                    If xmlNode.Element("lineofbusiness").Element("id") Is Nothing Then
                                        xTarget = xmlNode.Element("lineofbusiness")
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Add(xSubNode)
                                    Else
                                        xmlNode.Element("lineofbusiness").Element("id").Value = _Id
                                    End If

                                ' This is the engagement's own <maincontact>. Rows whose object
                                ' part is one of the split-bill kinds reach their own
                                ' "maincontact" Cases and write into the matching entries instead.
                                Case "maincontact"
                                    If xmlNode.Element("maincontact") Is Nothing Then Continue For
                                    If xmlNode.Element("maincontact").Element("id") Is Nothing Then
                                        xTarget = xmlNode.Element("maincontact")
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Add(xSubNode)
                                    Else
                                        xmlNode.Element("maincontact").Element("id").Value = _Id
                                    End If

                                ' The opportunity reference is filled only when present. A
                                ' looked-up opportunity id with no <opportunity> element in the
                                ' request is dropped without a warning.
                                Case "opportunity"
                                    If xmlNode.Element("opportunity") Is Nothing Then Continue For
                                    If xmlNode.Element("opportunity").Element("id") Is Nothing Then
                                        xTarget = xmlNode.Element("opportunity")
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Add(xSubNode)
                                    Else
                                        xmlNode.Element("opportunity").Element("id").Value = _Id
                                    End If

                                ' Example: two rows for "engagement.remittoaddress" with ids "20"
                                ' and "21" leave <id>21</id>, because rows run in table order and
                                ' the second overwrites the first.
                                Case "remittoaddress"
                                    If xmlNode.Element("remittoaddress") Is Nothing Then Continue For
                                    If xmlNode.Element("remittoaddress").Element("id") Is Nothing Then
                                        xTarget = xmlNode.Element("remittoaddress")
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Add(xSubNode)
                                    Else
                                        xmlNode.Element("remittoaddress").Element("id").Value = _Id
                                    End If

                                ' The second-level approver follows the same steps. A caller-sent
                                ' <id> inside <secondlevelapprover> is always replaced by the
                                ' looked-up id.
                                Case "secondlevelapprover"
                                    If xmlNode.Element("secondlevelapprover") Is Nothing Then Continue For
                                    If xmlNode.Element("secondlevelapprover").Element("id") Is Nothing Then
                                        xTarget = xmlNode.Element("secondlevelapprover")
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Add(xSubNode)
                                    Else
                                        xmlNode.Element("secondlevelapprover").Element("id").Value = _Id
                                    End If

                                ' The support desk reference is written only under the first
                                ' <supportdesk> child of xmlNode. Nothing is created when it is
                                ' absent.
                                Case "supportdesk"
                                    If xmlNode.Element("supportdesk") Is Nothing Then Continue For
                                    If xmlNode.Element("supportdesk").Element("id") Is Nothing Then
                                        xTarget = xmlNode.Element("supportdesk")
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Add(xSubNode)
                                    Else
                                        xmlNode.Element("supportdesk").Element("id").Value = _Id
                                    End If

                                ' A row tagged "engagement.timeapprover" reaches this label only.
                                ' Whole-string matching keeps it away from the alternate and
                                ' delegate time approver Cases above.
                                Case "timeapprover"
                                    If xmlNode.Element("timeapprover") Is Nothing Then Continue For
                                    If xmlNode.Element("timeapprover").Element("id") Is Nothing Then
                                        xTarget = xmlNode.Element("timeapprover")
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Add(xSubNode)
                                    Else
                                        xmlNode.Element("timeapprover").Element("id").Value = _Id
                                    End If

                                ' Example: id "77" for "engagement.workperformedfor" appends
                                ' <id>77</id> inside <workperformedfor>, or changes the text of
                                ' its existing <id> to 77.
                                Case "workperformedfor"
                                    If xmlNode.Element("workperformedfor") Is Nothing Then Continue For
                                    If xmlNode.Element("workperformedfor").Element("id") Is Nothing Then
                                        xTarget = xmlNode.Element("workperformedfor")
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Add(xSubNode)
                                    Else
                                        xmlNode.Element("workperformedfor").Element("id").Value = _Id
                                    End If

                                ' The code and GL fields from here on use the same <id>-child
                                ' steps as the people and organisation fields above.
                                Case "billingcurrency"
                                    ' The engagement's billing currency is separate from the
                                    ' billing currency on billing rates and rate history. Those
                                    ' rows carry a different object part and never reach this
                                    ' Case.
                                    If xmlNode.Element("billingcurrency") Is Nothing Then Continue For
                                    If xmlNode.Element("billingcurrency").Element("id") Is Nothing Then
                                        xTarget = xmlNode.Element("billingcurrency")
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Add(xSubNode)
                                    Else
                                        xmlNode.Element("billingcurrency").Element("id").Value = _Id
                                    End If

                                ' "billingtype" and "expensebillingtype" are separate labels and
                                ' separate elements. A row for one leaves the other untouched.
                                Case "billingtype"
                                    If xmlNode.Element("billingtype") Is Nothing Then Continue For
                                    If xmlNode.Element("billingtype").Element("id") Is Nothing Then
                                        xTarget = xmlNode.Element("billingtype")
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Add(xSubNode)
                                    Else
                                        xmlNode.Element("billingtype").Element("id").Value = _Id
                                    End If

                                ' The contract type gets an <id> child like the references above.
                                ' It is not written as the element's own text, unlike crgl and the
                                ' other plain-text fields on fixed fees.
                                Case "contracttype"
                                    If xmlNode.Element("contracttype") Is Nothing Then Continue For
                                    If xmlNode.Element("contracttype").Element("id") Is Nothing Then
                                        xTarget = xmlNode.Element("contracttype")
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Add(xSubNode)
                                    Else
                                        xmlNode.Element("contracttype").Element("id").Value = _Id
                                    End If

                                ' Example: id "2" for "engagement.engagementstatus" changes
                                ' <engagementstatus><name>X</name></engagementstatus> into the
                                ' same element with <id>2</id> appended.
                                Case "engagementstatus"
                                    If xmlNode.Element("engagementstatus") Is Nothing Then Continue For
                                    If xmlNode.Element("engagementstatus").Element("id") Is Nothing Then
                                        xTarget = xmlNode.Element("engagementstatus")
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Add(xSubNode)
                                    Else
                                        xmlNode.Element("engagementstatus").Element("id").Value = _Id
                                    End If

                                ' The expense billing type is filled only when the caller sent
                                ' <expensebillingtype>. A row for it never creates the element.
                                Case "expensebillingtype"
                                    If xmlNode.Element("expensebillingtype") Is Nothing Then Continue For
                                    If xmlNode.Element("expensebillingtype").Element("id") Is Nothing Then
                                        xTarget = xmlNode.Element("expensebillingtype")
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Add(xSubNode)
                                    Else
                                        xmlNode.Element("expensebillingtype").Element("id").Value = _Id
                                    End If

                                ' "expensegla" and "expenseglaid" below are two separate labels
                                ' and two separate elements. A row for one never writes into the
                                ' other.
                                Case "expensegla"
                                    If xmlNode.Element("expensegla") Is Nothing Then Continue For
                                    If xmlNode.Element("expensegla").Element("id") Is Nothing Then
                                        xTarget = xmlNode.Element("expensegla")
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Add(xSubNode)
                                    Else
                                        xmlNode.Element("expensegla").Element("id").Value = _Id
                                    End If

                                ' The payment terms follow the same steps. When <paymentterms> is
                                ' missing, the looked-up id is discarded and no warning is added.
                                Case "paymentterms"
                                    If xmlNode.Element("paymentterms") Is Nothing Then Continue For
                                    If xmlNode.Element("paymentterms").Element("id") Is Nothing Then
                                        xTarget = xmlNode.Element("paymentterms")
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Add(xSubNode)
                                    Else
                                        xmlNode.Element("paymentterms").Element("id").Value = _Id
                                    End If

                                ' Although the name ends in "id", this field still gets an
                                ' <id> child like the others, not its own text.
                                Case "timeglaid"
                                    If xmlNode.Element("timeglaid") Is Nothing Then Continue For
                                    If xmlNode.Element("timeglaid").Element("id") Is Nothing Then
                                        xTarget = xmlNode.Element("timeglaid")
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Add(xSubNode)
                                    Else
                                        xmlNode.Element("timeglaid").Element("id").Value = _Id
                                    End If

                                ' The requesttimeglaid field has its own element, distinct from
                                ' <timeglaid> above. Each receives only the id from rows that name
                                ' it exactly.
                                Case "requesttimeglaid"
                                    If xmlNode.Element("requesttimeglaid") Is Nothing Then Continue For
                                    If xmlNode.Element("requesttimeglaid").Element("id") Is Nothing Then
                                        xTarget = xmlNode.Element("requesttimeglaid")
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Add(xSubNode)
                                    Else
                                        xmlNode.Element("requesttimeglaid").Element("id").Value = _Id
                                    End If

                                ' Example: id "5005" for "engagement.expenseglaid" puts
                                ' <id>5005</id> inside <expenseglaid>. <expensegla>, if present,
                                ' keeps whatever it had.
                                Case "expenseglaid"
                                    If xmlNode.Element("expenseglaid") Is Nothing Then Continue For
                                    If xmlNode.Element("expenseglaid").Element("id") Is Nothing Then
                                        xTarget = xmlNode.Element("expenseglaid")
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Add(xSubNode)
                                    Else
                                        xmlNode.Element("expenseglaid").Element("id").Value = _Id
                                    End If

                                ' The request product GL field is filled in the same way and only
                                ' when the caller sent <requestproductglaid> directly under the
                                ' engagement.
                                Case "requestproductglaid"
                                    If xmlNode.Element("requestproductglaid") Is Nothing Then Continue For
                                    If xmlNode.Element("requestproductglaid").Element("id") Is Nothing Then
                                        xTarget = xmlNode.Element("requestproductglaid")
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Add(xSubNode)
                                    Else
                                        xmlNode.Element("requestproductglaid").Element("id").Value = _Id
                                    End If

                                ' This is the last engagement-level field handled with an <id>
                                ' child. The two Cases after it work on repeating entries instead.
                                Case "additionalitemsglaid"
                                    If xmlNode.Element("additionalitemsglaid") Is Nothing Then Continue For
                                    If xmlNode.Element("additionalitemsglaid").Element("id") Is Nothing Then
                                        xTarget = xmlNode.Element("additionalitemsglaid")
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Add(xSubNode)
                                    Else
                                        xmlNode.Element("additionalitemsglaid").Element("id").Value = _Id
                                    End If

                                ' Unlike the other engagement fields, these two are repeating
                                ' entries found by subitemid, and their <id> goes directly on
                                ' the entry element, not in a child.
                                Case "resourceallowedview"
                                    ' The subitemid column is read only inside Cases like this
                                    ' one. A table without that column fails only when the first
                                    ' such row is reached, after earlier rows have already been
                                    ' applied.
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    ' The subitemid goes into the predicate without quotes, so
                                    ' XPath compares it with <index> as a number. Subitemid
                                    ' "3" matches <index>3</index> and also
                                    ' <index>3.0</index>. An empty subitemid, which is what a
                                    ' DBNull gives after ToString, leaves "[index=]". That is
                                    ' not valid XPath, and the exception ends the whole pass.
                                    ' The leading // searches the whole document that holds
                                    ' xmlNode, and only the first match is used.
                                    xTarget = xmlNode.XPathSelectElement("//resourcesallowedview/resourceallowedview[index=" & _SubItemId & "]")
                                    ' No entry with that index means the row is dropped
                                    ' without a warning.
                                    If xTarget Is Nothing Then Continue For
                                    ' The <id> goes straight onto the matched
                                    ' <resourceallowedview> entry. Example: subitemid "2" and id
                                    ' "40" give
                                    ' <resourceallowedview><index>2</index>…<id>40</id></resourceallowedview>.
                                    If xTarget.Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Add(xSubNode)
                                    Else
                                        ' An existing <id> on the entry is overwritten, so a
                                        ' caller-sent id on a view entry is replaced by the
                                        ' looked-up one.
                                        xTarget.Element("id").Value = _Id
                                    End If

                                ' Edit entries live under <resourcesallowededit> and have their
                                ' own index numbering. Subitemid "1" here matches the edit entry
                                ' with index 1, never a view entry.
                                Case "resourceallowededit"
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    ' A subitemid such as "03" still matches <index>3</index>,
                                    ' because the predicate compares numbers. An entry that
                                    ' carries two <index> children matches when either of them
                                    ' equals the subitemid.
                                    xTarget = xmlNode.XPathSelectElement("//resourcesallowededit/resourceallowededit[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing Then Continue For
                                    If xTarget.Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Add(xSubNode)
                                    Else
                                        xTarget.Element("id").Value = _Id
                                    End If

                            End Select

                        ' Billing rates repeat. Every field here first finds the rate whose
                        ' <index> equals the row's subitemid, then fills the <id> of the named
                        ' child. A rate without that child is skipped.
                        Case "engagementbillingrate"
                            ' Every label under this branch first resolves the rate by index. Rows
                            ' for several fields of the same rate run the same XPath again, once
                            ' per row.
                            Select Case _name
                                ' The rate's engagement id also feeds the one-engagement
                                ' check, and it is written only when the rate has an
                                ' <engagement> element.
                                Case "engagement"
                                    ' A subitemid that is not a number, such as "abc", turns the
                                    ' predicate into "[index=abc]". That is valid XPath and
                                    ' compares <index> with a child element named <abc>. It
                                    ' normally finds no rate, and the row is dropped without a
                                    ' warning.
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    ' The // search can find an <engagementbillingrate> under any
                                    ' <engagementbillingrates> in the document, not only one
                                    ' directly under xmlNode.
                                    xTarget = xmlNode.XPathSelectElement("//engagementbillingrates/engagementbillingrate[index=" & _SubItemId & "]")
                                    ' Both the rate and its <engagement> child must exist
                                    ' before the consistency check is reached. A skipped row
                                    ' never sets or tests _Sub_EngId, so only references the
                                    ' caller actually sent are compared.
                                    If xTarget Is Nothing OrElse xTarget.Element("engagement") Is Nothing Then Continue For
                                    ' _Sub_EngId is not declared in this method, and an empty
                                    ' value means no sub-record engagement id has been seen
                                    ' yet. The first engagement reference found among the
                                    ' sub-records sets it, and every later one is compared
                                    ' with it. This covers billing rates, revenue recognition,
                                    ' fixed fees, products, projected resources, request
                                    ' processing rules, SLAs, the split-bill rules and
                                    ' overrides, work location and work code. Fields of the
                                    ' engagement itself take no part. After SetError returns,
                                    ' the loop goes on and the mismatching id is still written
                                    ' into its own node below. The XML can therefore hold
                                    ' different engagement ids, and the error is the only sign
                                    ' of it.
                                    If _Sub_EngId = "" Then
                                        ' This method never clears _Sub_EngId. Whatever it holds
                                        ' when the call starts counts as already seen, and only an
                                        ' empty value lets this row set it.
                                        _Sub_EngId = _Id
                                    Else
                                        ' This is the only engagement check that compares through
                                        ' COMUtility.CompareGuid. The other sub-objects compare
                                        ' the two strings with the <> operator.
                                        If (COMUtility.CompareGuid(_Sub_EngId, _Id) = False) Then
                                            ' Worked example: three engagement references arrive
                                            ' in table order with ids A, B, B. A sets _Sub_EngId,
                                            ' and each B is then compared with A and adds its own
                                            ' error, giving two errors. The stored value stays A.
                                            CPEx.SetError(ECPAlert.Api_SubObject_EngId_Mismatch, "The sub-object engagement ids should match.", True, "")
                                        End If
                                    End If
                                    ' Only the <engagement> child of the matched rate is filled.
                                    ' The check above runs before this write, so the rate's own
                                    ' value is compared before it is stored.
                                    If xTarget.Element("engagement").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Element("engagement").Add(xSubNode)
                                    Else
                                        xTarget.Element("engagement").Element("id").Value = _Id
                                    End If

                                ' The same field name under the engagement itself is a
                                ' separate Case, because the object part of the tagname
                                ' decides where the id goes.
                                Case "billingoffice"
                                    ' Example: subitemid "2" and id "15" put <id>15</id> under the
                                    ' <billingoffice> of the rate whose <index> is 2. A rate with
                                    ' no <billingoffice> is skipped.
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementbillingrates/engagementbillingrate[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing OrElse xTarget.Element("billingoffice") Is Nothing Then Continue For
                                    If xTarget.Element("billingoffice").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Element("billingoffice").Add(xSubNode)
                                    Else
                                        xTarget.Element("billingoffice").Element("id").Value = _Id
                                    End If

                                ' "billingrole" and "defaultbillingrole" are separate labels and
                                ' separate children of the rate. A row for one never fills the
                                ' other.
                                Case "billingrole"
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementbillingrates/engagementbillingrate[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing OrElse xTarget.Element("billingrole") Is Nothing Then Continue For
                                    If xTarget.Element("billingrole").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Element("billingrole").Add(xSubNode)
                                    Else
                                        xTarget.Element("billingrole").Element("id").Value = _Id
                                    End If

                                ' The rate's cost center is resolved per rate. Two rates with
                                ' different indexes can each get a different cost center id from
                                ' their own rows.
                                Case "costcenter"
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementbillingrates/engagementbillingrate[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing OrElse xTarget.Element("costcenter") Is Nothing Then Continue For
                                    If xTarget.Element("costcenter").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Element("costcenter").Add(xSubNode)
                                    Else
                                        xTarget.Element("costcenter").Element("id").Value = _Id
                                    End If

                                ' The default billing role on a rate is filled only when the rate
                                ' already has a <defaultbillingrole> element.
                                Case "defaultbillingrole"
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementbillingrates/engagementbillingrate[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing OrElse xTarget.Element("defaultbillingrole") Is Nothing Then Continue For
                                    If xTarget.Element("defaultbillingrole").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Element("defaultbillingrole").Add(xSubNode)
                                    Else
                                        xTarget.Element("defaultbillingrole").Element("id").Value = _Id
                                    End If

                                ' When two rates share the same <index> value, every resource row
                                ' for that index lands on the first of them in document order. The
                                ' second rate's <resource> stays without an id.
                                Case "resource"
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementbillingrates/engagementbillingrate[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing OrElse xTarget.Element("resource") Is Nothing Then Continue For
                                    If xTarget.Element("resource").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Element("resource").Add(xSubNode)
                                    Else
                                        xTarget.Element("resource").Element("id").Value = _Id
                                    End If

                                ' The rate's billing currency is independent of the engagement's
                                ' <billingcurrency>. Only rows whose object part is
                                ' "engagementbillingrate" reach it.
                                Case "billingcurrency"
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementbillingrates/engagementbillingrate[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing OrElse xTarget.Element("billingcurrency") Is Nothing Then Continue For
                                    If xTarget.Element("billingcurrency").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Element("billingcurrency").Add(xSubNode)
                                    Else
                                        xTarget.Element("billingcurrency").Element("id").Value = _Id
                                    End If

                                ' Cost currency follows the same steps. If the looked-up id was a
                                ' marker, the row never got this far and the rate's <costcurrency>
                                ' keeps only its name.
                                Case "costcurrency"
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementbillingrates/engagementbillingrate[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing OrElse xTarget.Element("costcurrency") Is Nothing Then Continue For
                                    If xTarget.Element("costcurrency").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Element("costcurrency").Add(xSubNode)
                                    Else
                                        xTarget.Element("costcurrency").Element("id").Value = _Id
                                    End If

                            End Select

                        ' Rate history rows are found by their own index in the history
                        ' collection, separate from the index numbering of the current rates.
                        Case "engagementbillingratehistory"
                            ' Rate history supports only three fields: resource, billing currency
                            ' and cost currency. A history row for any other field matches no
                            ' label and changes nothing.
                            Select Case _name
                                ' Example: subitemid "1" and id "60" fill the <resource> of the
                                ' history entry with index 1. They do not touch the current rate
                                ' with index 1, which lives under a different wrapper.
                                Case "resource"
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementbillingrateshistory/engagementbillingratehistory[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing OrElse xTarget.Element("resource") Is Nothing Then Continue For
                                    If xTarget.Element("resource").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Element("resource").Add(xSubNode)
                                    Else
                                        xTarget.Element("resource").Element("id").Value = _Id
                                    End If

                                ' The billing currency of a history entry is filled only when that
                                ' entry already has a <billingcurrency> child.
                                Case "billingcurrency"
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementbillingrateshistory/engagementbillingratehistory[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing OrElse xTarget.Element("billingcurrency") Is Nothing Then Continue For
                                    If xTarget.Element("billingcurrency").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Element("billingcurrency").Add(xSubNode)
                                    Else
                                        xTarget.Element("billingcurrency").Element("id").Value = _Id
                                    End If

                                ' A history entry's cost currency is filled the same way. Its <id>
                                ' is overwritten when one is already there.
                                Case "costcurrency"
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementbillingrateshistory/engagementbillingratehistory[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing OrElse xTarget.Element("costcurrency") Is Nothing Then Continue For
                                    If xTarget.Element("costcurrency").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Element("costcurrency").Add(xSubNode)
                                    Else
                                        xTarget.Element("costcurrency").Element("id").Value = _Id
                                    End If

                            End Select

                        ' Revenue recognition is a single sub-object, taken as the direct
                        ' child <engagementrevrec> with no subitemid. Its GL references
                        ' crgltime and drgltime get an <id> child, unlike crgl and drgl on
                        ' fixed fees and products.
                        Case "engagementrevrec"
                            ' Every lookup in this branch uses Element, so only the first
                            ' <engagementrevrec> directly under xmlNode is ever filled. Any
                            ' subitemid on these rows is ignored.
                            Select Case _name
                                ' Rev-rec's engagement is compared with the <> operator on the
                                ' strings, not through CompareGuid as on billing rates.
                                Case "engagement"
                                    ' The rev-rec element and its <engagement> child must both
                                    ' be present before the consistency check is reached.
                                    If xmlNode.Element("engagementrevrec") Is Nothing OrElse xmlNode.Element("engagementrevrec").Element("engagement") Is Nothing Then Continue For
                                    If _Sub_EngId = "" Then
                                        _Sub_EngId = _Id
                                    Else
                                        ' Example: a billing-rate row earlier in the table set
                                        ' _Sub_EngId to "A". A rev-rec engagement id of "B" then
                                        ' adds one error here, and "B" is still written below.
                                        If _Sub_EngId <> _Id Then
                                            CPEx.SetError(ECPAlert.Api_SubObject_EngId_Mismatch, "The sub-object engagement ids should match.", True, "")
                                        End If
                                    End If
                                    If xmlNode.Element("engagementrevrec").Element("engagement").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xmlNode.Element("engagementrevrec").Element("engagement").Add(xSubNode)
                                    Else
                                        xmlNode.Element("engagementrevrec").Element("engagement").Element("id").Value = _Id
                                    End If

                                ' Skipped without a warning when the caller sent no <crgltime>
                                ' under <engagementrevrec>.
                                Case "crgltime"
                                    ' Example: id "410" for "engagementrevrec.crgltime" gives
                                    ' <crgltime> an <id>410</id> child inside <engagementrevrec>.
                                    ' The element's own text is left as the caller sent it.
                                    If xmlNode.Element("engagementrevrec") Is Nothing OrElse xmlNode.Element("engagementrevrec").Element("crgltime") Is Nothing Then Continue For
                                    If xmlNode.Element("engagementrevrec").Element("crgltime").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xmlNode.Element("engagementrevrec").Element("crgltime").Add(xSubNode)
                                    Else
                                        xmlNode.Element("engagementrevrec").Element("crgltime").Element("id").Value = _Id
                                    End If

                                ' drgltime follows the same steps as crgltime and is never created
                                ' when missing.
                                Case "drgltime"
                                    If xmlNode.Element("engagementrevrec") Is Nothing OrElse xmlNode.Element("engagementrevrec").Element("drgltime") Is Nothing Then Continue For
                                    If xmlNode.Element("engagementrevrec").Element("drgltime").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xmlNode.Element("engagementrevrec").Element("drgltime").Add(xSubNode)
                                    Else
                                        xmlNode.Element("engagementrevrec").Element("drgltime").Element("id").Value = _Id
                                    End If

                            End Select

                        ' Fixed fees repeat and are found by the row's subitemid. Reference
                        ' fields get an <id> child, while the GL and method fields further
                        ' down take the id as their own text.
                        Case "engagementfixedfee"
                            ' Fixed fees are found with the // search. An <engagementfixedfee>
                            ' inside an <engagementfixedfees> wrapper anywhere in the document can
                            ' match, and only the first one with a given index is used.
                            Select Case _name
                                ' A fixed fee's engagement takes part in the one-engagement check
                                ' before it is written. Fees that share an index all resolve to
                                ' the first of them, so only that one is checked and filled.
                                Case "engagement"
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementfixedfees/engagementfixedfee[index=" & _SubItemId & "]")
                                    ' A fee without an <engagement> child neither sets nor
                                    ' tests _Sub_EngId.
                                    If xTarget Is Nothing OrElse xTarget.Element("engagement") Is Nothing Then Continue For
                                    If _Sub_EngId = "" Then
                                        _Sub_EngId = _Id
                                    Else
                                        ' The mismatch test here is the plain <> operator on the
                                        ' two strings.
                                        If _Sub_EngId <> _Id Then
                                            CPEx.SetError(ECPAlert.Api_SubObject_EngId_Mismatch, "The sub-object engagement ids should match.", True, "")
                                        End If
                                    End If
                                    If xTarget.Element("engagement").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Element("engagement").Add(xSubNode)
                                    Else
                                        xTarget.Element("engagement").Element("id").Value = _Id
                                    End If

                                ' "workcodecategory" and "workcode" are separate labels, and each
                                ' fills only its own child of the fee.
                                Case "workcodecategory"
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementfixedfees/engagementfixedfee[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing OrElse xTarget.Element("workcodecategory") Is Nothing Then Continue For
                                    If xTarget.Element("workcodecategory").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Element("workcodecategory").Add(xSubNode)
                                    Else
                                        xTarget.Element("workcodecategory").Element("id").Value = _Id
                                    End If

                                ' Example: subitemid "4" and id "88" put <id>88</id> inside the
                                ' <workcode> of the fee with <index>4</index>. A fee with no
                                ' <workcode> is skipped.
                                Case "workcode"
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementfixedfees/engagementfixedfee[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing OrElse xTarget.Element("workcode") Is Nothing Then Continue For
                                    If xTarget.Element("workcode").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Element("workcode").Add(xSubNode)
                                    Else
                                        xTarget.Element("workcode").Element("id").Value = _Id
                                    End If

                                ' The fee's work location group is filled only when present, the
                                ' same as <worklocation> below. Neither is ever created.
                                Case "worklocationgroup"
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementfixedfees/engagementfixedfee[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing OrElse xTarget.Element("worklocationgroup") Is Nothing Then Continue For
                                    If xTarget.Element("worklocationgroup").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Element("worklocationgroup").Add(xSubNode)
                                    Else
                                        xTarget.Element("worklocationgroup").Element("id").Value = _Id
                                    End If

                                ' As with every indexed entry, a subitemid that matches no fee
                                ' drops the row without a warning.
                                Case "worklocation"
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementfixedfees/engagementfixedfee[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing OrElse xTarget.Element("worklocation") Is Nothing Then Continue For
                                    If xTarget.Element("worklocation").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Element("worklocation").Add(xSubNode)
                                    Else
                                        xTarget.Element("worklocation").Element("id").Value = _Id
                                    End If

                                ' For crgl, drgl, revmethod and invoiceglaid the id becomes
                                ' the element's own text, not an <id> child. The element is
                                ' created on the fixed fee when the caller did not send it.
                                ' Only a missing fixed fee stops the row, unlike the reference
                                ' fields above, which are skipped when absent.
                                Case "crgl"
                                    ' Worked example: subitemid "1" and id "7" on a fee sent as
                                    ' <engagementfixedfee><index>1</index><crgl>Sales</crgl></engagementfixedfee>
                                    ' leave <crgl>7</crgl>. The name the caller sent is replaced,
                                    ' not kept beside the id.
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementfixedfees/engagementfixedfee[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing Then Continue For
                                    ' When the fee has no <crgl>, a new one is appended after the
                                    ' fee's other children and holds only the id.
                                    If xTarget.Element("crgl") Is Nothing Then
                                        xSubNode = New XElement("crgl")
                                        xSubNode.Value = _Id
                                        xTarget.Add(xSubNode)
                                    Else
                                        ' Setting Value on the existing <crgl> replaces all of its
                                        ' content, including any child elements, with the id text.
                                        xTarget.Element("crgl").Value = _Id
                                    End If

                                ' drgl is handled like crgl: the fee's <drgl> becomes the id text,
                                ' and is created when missing.
                                Case "drgl"
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementfixedfees/engagementfixedfee[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing Then Continue For
                                    If xTarget.Element("drgl") Is Nothing Then
                                        xSubNode = New XElement("drgl")
                                        xSubNode.Value = _Id
                                        xTarget.Add(xSubNode)
                                    Else
                                        xTarget.Element("drgl").Value = _Id
                                    End If

                                ' Example: id "2" for "engagementfixedfee.revmethod" with
                                ' subitemid "3" leaves <revmethod>2</revmethod> on the fee with
                                ' index 3, whatever text the caller sent there.
                                Case "revmethod"
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementfixedfees/engagementfixedfee[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing Then Continue For
                                    If xTarget.Element("revmethod") Is Nothing Then
                                        xSubNode = New XElement("revmethod")
                                        xSubNode.Value = _Id
                                        xTarget.Add(xSubNode)
                                    Else
                                        xTarget.Element("revmethod").Value = _Id
                                    End If

                                ' The fee's invoiceglaid takes the id as its own text and is
                                ' created when absent. This differs from the engagement-level GL
                                ' fields, which get an <id> child.
                                Case "invoiceglaid"
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementfixedfees/engagementfixedfee[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing Then Continue For
                                    If xTarget.Element("invoiceglaid") Is Nothing Then
                                        xSubNode = New XElement("invoiceglaid")
                                        xSubNode.Value = _Id
                                        xTarget.Add(xSubNode)
                                    Else
                                        xTarget.Element("invoiceglaid").Value = _Id
                                    End If

                            End Select

                        ' Fixed fee items are found by their own index. Every field here gets
                        ' an <id> child and is skipped when absent.
                        Case "engagementfixedfeeitem"
                            ' Fixed fee items have their own wrapper and index numbering.
                            ' Subitemid "1" here selects the item with index 1, not the fee with
                            ' index 1.
                            Select Case _name
                                ' The item's parent fee is resolved to an id like any other
                                ' reference, from the name in <parentfixedfee>.
                                Case "parentfixedfee"
                                    ' Example: subitemid "2" and id "501" put <id>501</id> under
                                    ' the <parentfixedfee> of item 2. An item without
                                    ' <parentfixedfee> is skipped.
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementfixedfeeitems/engagementfixedfeeitem[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing OrElse xTarget.Element("parentfixedfee") Is Nothing Then Continue For
                                    If xTarget.Element("parentfixedfee").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Element("parentfixedfee").Add(xSubNode)
                                    Else
                                        xTarget.Element("parentfixedfee").Element("id").Value = _Id
                                    End If

                                ' The item's work code category is filled only when present and is
                                ' never created.
                                Case "workcodecategory"
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementfixedfeeitems/engagementfixedfeeitem[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing OrElse xTarget.Element("workcodecategory") Is Nothing Then Continue For
                                    If xTarget.Element("workcodecategory").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Element("workcodecategory").Add(xSubNode)
                                    Else
                                        xTarget.Element("workcodecategory").Element("id").Value = _Id
                                    End If

                                ' The item's work code is independent of the fee's work code. Only
                                ' rows whose object part is "engagementfixedfeeitem" reach this
                                ' label.
                                Case "workcode"
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementfixedfeeitems/engagementfixedfeeitem[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing OrElse xTarget.Element("workcode") Is Nothing Then Continue For
                                    If xTarget.Element("workcode").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Element("workcode").Add(xSubNode)
                                    Else
                                        xTarget.Element("workcode").Element("id").Value = _Id
                                    End If

                                ' The work location group on an item is filled only when the item
                                ' already carries that element.
                                Case "worklocationgroup"
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementfixedfeeitems/engagementfixedfeeitem[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing OrElse xTarget.Element("worklocationgroup") Is Nothing Then Continue For
                                    If xTarget.Element("worklocationgroup").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Element("worklocationgroup").Add(xSubNode)
                                    Else
                                        xTarget.Element("worklocationgroup").Element("id").Value = _Id
                                    End If

                                ' The item's work location is filled the same way. This is the
                                ' last field handled for fixed fee items.
                                Case "worklocation"
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementfixedfeeitems/engagementfixedfeeitem[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing OrElse xTarget.Element("worklocation") Is Nothing Then Continue For
                                    If xTarget.Element("worklocation").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Element("worklocation").Add(xSubNode)
                                    Else
                                        xTarget.Element("worklocation").Element("id").Value = _Id
                                    End If

                            End Select

                        ' Products are found by subitemid. Most reference fields get an <id>
                        ' child. Crgl, drgl, revmethod, invoiceglaid and billablestatus take
                        ' the id as their own text and are created when missing.
                        Case "engagementproduct"
                            ' Each product is found by subitemid under <engagementproducts>. Only
                            ' the first product in document order with that index is used.
                            Select Case _name
                                ' A product's engagement joins the one-engagement check before it
                                ' is written, compared with the <> operator.
                                Case "engagement"
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementproducts/engagementproduct[index=" & _SubItemId & "]")
                                    ' A product without an <engagement> child neither sets nor
                                    ' tests _Sub_EngId.
                                    If xTarget Is Nothing OrElse xTarget.Element("engagement") Is Nothing Then Continue For
                                    If _Sub_EngId = "" Then
                                        _Sub_EngId = _Id
                                    Else
                                        If _Sub_EngId <> _Id Then
                                            CPEx.SetError(ECPAlert.Api_SubObject_EngId_Mismatch, "The sub-object engagement ids should match.", True, "")
                                        End If
                                    End If
                                    If xTarget.Element("engagement").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Element("engagement").Add(xSubNode)
                                    Else
                                        xTarget.Element("engagement").Element("id").Value = _Id
                                    End If

                                ' Example: subitemid "1" and id "2200" put <id>2200</id> inside
                                ' the <product> of the product entry with index 1. The entry's
                                ' other children are left alone.
                                Case "product"
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementproducts/engagementproduct[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing OrElse xTarget.Element("product") Is Nothing Then Continue For
                                    If xTarget.Element("product").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Element("product").Add(xSubNode)
                                    Else
                                        xTarget.Element("product").Element("id").Value = _Id
                                    End If

                                ' The product's project is filled only when the entry has a
                                ' <project> element, and nothing is created when it does not.
                                Case "project"
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementproducts/engagementproduct[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing OrElse xTarget.Element("project") Is Nothing Then Continue For
                                    If xTarget.Element("project").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Element("project").Add(xSubNode)
                                    Else
                                        xTarget.Element("project").Element("id").Value = _Id
                                    End If

                                ' The work location group of a product entry is handled in the
                                ' same way and is never created.
                                Case "worklocationgroup"
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementproducts/engagementproduct[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing OrElse xTarget.Element("worklocationgroup") Is Nothing Then Continue For
                                    If xTarget.Element("worklocationgroup").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Element("worklocationgroup").Add(xSubNode)
                                    Else
                                        xTarget.Element("worklocationgroup").Element("id").Value = _Id
                                    End If

                                ' The product's work location is filled with an <id> child and
                                ' skipped when absent.
                                Case "worklocation"
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementproducts/engagementproduct[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing OrElse xTarget.Element("worklocation") Is Nothing Then Continue For
                                    If xTarget.Element("worklocation").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Element("worklocation").Add(xSubNode)
                                    Else
                                        xTarget.Element("worklocation").Element("id").Value = _Id
                                    End If

                                ' From here the product fields are written as the element's
                                ' own text and created if missing. Only a missing product
                                ' stops the row.
                                Case "crgl"
                                    ' Example: subitemid "5" and id "31" leave <crgl>31</crgl> on
                                    ' product 5, appended after its other children when the caller
                                    ' sent no <crgl>.
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementproducts/engagementproduct[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing Then Continue For
                                    If xTarget.Element("crgl") Is Nothing Then
                                        xSubNode = New XElement("crgl")
                                        xSubNode.Value = _Id
                                        xTarget.Add(xSubNode)
                                    Else
                                        xTarget.Element("crgl").Value = _Id
                                    End If

                                ' The product's drgl is written as its own text and created when
                                ' missing.
                                Case "drgl"
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementproducts/engagementproduct[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing Then Continue For
                                    If xTarget.Element("drgl") Is Nothing Then
                                        xSubNode = New XElement("drgl")
                                        xSubNode.Value = _Id
                                        xTarget.Add(xSubNode)
                                    Else
                                        xTarget.Element("drgl").Value = _Id
                                    End If

                                ' The product's revmethod text becomes the id, and any name the
                                ' caller put there is replaced.
                                Case "revmethod"
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementproducts/engagementproduct[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing Then Continue For
                                    If xTarget.Element("revmethod") Is Nothing Then
                                        xSubNode = New XElement("revmethod")
                                        xSubNode.Value = _Id
                                        xTarget.Add(xSubNode)
                                    Else
                                        xTarget.Element("revmethod").Value = _Id
                                    End If

                                ' Back to the <id>-child form: the product's resource is
                                ' skipped when the caller did not send it.
                                Case "resource"
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementproducts/engagementproduct[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing OrElse xTarget.Element("resource") Is Nothing Then Continue For
                                    If xTarget.Element("resource").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Element("resource").Add(xSubNode)
                                    Else
                                        xTarget.Element("resource").Element("id").Value = _Id
                                    End If

                                ' A product's invoiceglaid is written as plain text. A caller-sent
                                ' value is overwritten, and a missing element is appended.
                                Case "invoiceglaid"
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementproducts/engagementproduct[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing Then Continue For
                                    If xTarget.Element("invoiceglaid") Is Nothing Then
                                        xSubNode = New XElement("invoiceglaid")
                                        xSubNode.Value = _Id
                                        xTarget.Add(xSubNode)
                                    Else
                                        xTarget.Element("invoiceglaid").Value = _Id
                                    End If

                                ' Billable status also takes the id as its own text and is
                                ' created when missing.
                                Case "billablestatus"
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementproducts/engagementproduct[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing Then Continue For
                                    ' Example: a caller-sent
                                    ' <billablestatus>Billable</billablestatus> with id "1"
                                    ' becomes <billablestatus>1</billablestatus>.
                                    If xTarget.Element("billablestatus") Is Nothing Then
                                        xSubNode = New XElement("billablestatus")
                                        xSubNode.Value = _Id
                                        xTarget.Add(xSubNode)
                                    Else
                                        xTarget.Element("billablestatus").Value = _Id
                                    End If

                            End Select

                        ' Projected resources are found by subitemid. All their fields get an
                        ' <id> child and are skipped when absent.
                        Case "engagementprojectedresource"
                            ' Projected resources support engagement, billing office, billing
                            ' role, cpfunction, resource, requested resource and task. A row for
                            ' any other field changes nothing.
                            Select Case _name
                                ' The projected resource's engagement joins the one-engagement
                                ' check. It is compared with <> before it is stored.
                                Case "engagement"
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementprojectedresources/engagementprojectedresource[index=" & _SubItemId & "]")
                                    ' A projected resource without an <engagement> child
                                    ' neither sets nor tests _Sub_EngId.
                                    If xTarget Is Nothing OrElse xTarget.Element("engagement") Is Nothing Then Continue For
                                    If _Sub_EngId = "" Then
                                        _Sub_EngId = _Id
                                    Else
                                        If _Sub_EngId <> _Id Then
                                            CPEx.SetError(ECPAlert.Api_SubObject_EngId_Mismatch, "The sub-object engagement ids should match.", True, "")
                                        End If
                                    End If
                                    If xTarget.Element("engagement").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Element("engagement").Add(xSubNode)
                                    Else
                                        xTarget.Element("engagement").Element("id").Value = _Id
                                    End If

                                ' Only rows whose object part is "engagementprojectedresource"
                                ' reach this billing office. The engagement's and the billing
                                ' rates' billing offices stay as they are.
                                Case "billingoffice"
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementprojectedresources/engagementprojectedresource[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing OrElse xTarget.Element("billingoffice") Is Nothing Then Continue For
                                    If xTarget.Element("billingoffice").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Element("billingoffice").Add(xSubNode)
                                    Else
                                        xTarget.Element("billingoffice").Element("id").Value = _Id
                                    End If

                                ' Example: subitemid "3" and id "12" put <id>12</id> in the
                                ' <billingrole> of projected resource 3.
                                Case "billingrole"
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementprojectedresources/engagementprojectedresource[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing OrElse xTarget.Element("billingrole") Is Nothing Then Continue For
                                    If xTarget.Element("billingrole").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Element("billingrole").Add(xSubNode)
                                    Else
                                        xTarget.Element("billingrole").Element("id").Value = _Id
                                    End If

                                ' The cpfunction label is used exactly as it stands. The row fills
                                ' the <cpfunction> child of the matched projected resource when
                                ' present.
                                Case "cpfunction"
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementprojectedresources/engagementprojectedresource[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing OrElse xTarget.Element("cpfunction") Is Nothing Then Continue For
                                    If xTarget.Element("cpfunction").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Element("cpfunction").Add(xSubNode)
                                    Else
                                        xTarget.Element("cpfunction").Element("id").Value = _Id
                                    End If

                                ' "resource" and "requestedresource" are separate labels and
                                ' separate children. A row for one never writes the other.
                                Case "resource"
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementprojectedresources/engagementprojectedresource[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing OrElse xTarget.Element("resource") Is Nothing Then Continue For
                                    If xTarget.Element("resource").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Element("resource").Add(xSubNode)
                                    Else
                                        xTarget.Element("resource").Element("id").Value = _Id
                                    End If

                                ' The requested resource is filled only when the projected
                                ' resource already has that element.
                                Case "requestedresource"
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementprojectedresources/engagementprojectedresource[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing OrElse xTarget.Element("requestedresource") Is Nothing Then Continue For
                                    If xTarget.Element("requestedresource").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Element("requestedresource").Add(xSubNode)
                                    Else
                                        xTarget.Element("requestedresource").Element("id").Value = _Id
                                    End If

                                ' The projected resource's task gets an <id> child in the same
                                ' way. This is the last field handled for projected resources.
                                Case "task"
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementprojectedresources/engagementprojectedresource[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing OrElse xTarget.Element("task") Is Nothing Then Continue For
                                    If xTarget.Element("task").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Element("task").Add(xSubNode)
                                    Else
                                        xTarget.Element("task").Element("id").Value = _Id
                                    End If

                            End Select

                        ' The wrapper-level engagement here is found with Element, directly under
                        ' xmlNode, while the per-rule fields use the // search. A rule list placed
                        ' deeper in the document can therefore still get per-rule ids, but not the
                        ' wrapper's engagement.
                        Case "engagementrequestprocessingrule"
                            Select Case _name
                                Case "engagement"
                                    ' The rules' engagement is read from the wrapper
                                    ' <engagementrequestprocessingrules> itself, not from each
                                    ' rule. One id therefore serves every rule and no
                                    ' subitemid is used. Customer, billing role and fixed fee
                                    ' below are found per rule by index.
                                    If xmlNode.Element("engagementrequestprocessingrules") Is Nothing OrElse xmlNode.Element("engagementrequestprocessingrules").Element("engagement") Is Nothing Then Continue For
                                    ' One row fills the single wrapper engagement. If two rows
                                    ' target it with ids "A" then "B", the second adds a mismatch
                                    ' error and then overwrites the wrapper's <id> with "B".
                                    If _Sub_EngId = "" Then
                                        _Sub_EngId = _Id
                                    Else
                                        If _Sub_EngId <> _Id Then
                                            CPEx.SetError(ECPAlert.Api_SubObject_EngId_Mismatch, "The sub-object engagement ids should match.", True, "")
                                        End If
                                    End If
                                    If xmlNode.Element("engagementrequestprocessingrules").Element("engagement").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xmlNode.Element("engagementrequestprocessingrules").Element("engagement").Add(xSubNode)
                                    Else
                                        xmlNode.Element("engagementrequestprocessingrules").Element("engagement").Element("id").Value = _Id
                                    End If

                                ' A rule's customer is filled per rule. Subitemid "2" selects the
                                ' rule with <index>2</index> inside the rules wrapper.
                                Case "customer"
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementrequestprocessingrules/engagementrequestprocessingrule[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing OrElse xTarget.Element("customer") Is Nothing Then Continue For
                                    If xTarget.Element("customer").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Element("customer").Add(xSubNode)
                                    Else
                                        xTarget.Element("customer").Element("id").Value = _Id
                                    End If

                                ' The rule's billing role is filled only when that rule has a
                                ' <billingrole> element.
                                Case "billingrole"
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementrequestprocessingrules/engagementrequestprocessingrule[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing OrElse xTarget.Element("billingrole") Is Nothing Then Continue For
                                    If xTarget.Element("billingrole").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Element("billingrole").Add(xSubNode)
                                    Else
                                        xTarget.Element("billingrole").Element("id").Value = _Id
                                    End If

                                ' Example: subitemid "1" and id "900" put <id>900</id> inside the
                                ' <fixedfee> of rule 1. A rule with no <fixedfee> is skipped.
                                Case "fixedfee"
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementrequestprocessingrules/engagementrequestprocessingrule[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing OrElse xTarget.Element("fixedfee") Is Nothing Then Continue For
                                    If xTarget.Element("fixedfee").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Element("fixedfee").Add(xSubNode)
                                    Else
                                        xTarget.Element("fixedfee").Element("id").Value = _Id
                                    End If

                                ' Requesttype and requestbillingtype are written as the rule's
                                ' own child text and created when missing. Only a missing rule
                                ' stops the row.
                                Case "requesttype"
                                    ' Example: id "6" with subitemid "1" leaves
                                    ' <requesttype>6</requesttype> on rule 1, appended when the
                                    ' rule had none.
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementrequestprocessingrules/engagementrequestprocessingrule[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing Then Continue For
                                    If xTarget.Element("requesttype") Is Nothing Then
                                        xSubNode = New XElement("requesttype")
                                        xSubNode.Value = _Id
                                        xTarget.Add(xSubNode)
                                    Else
                                        xTarget.Element("requesttype").Value = _Id
                                    End If

                                ' requestbillingtype is written as the rule's child text, the same
                                ' as requesttype, and created when missing.
                                Case "requestbillingtype"
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementrequestprocessingrules/engagementrequestprocessingrule[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing Then Continue For
                                    If xTarget.Element("requestbillingtype") Is Nothing Then
                                        xSubNode = New XElement("requestbillingtype")
                                        xSubNode.Value = _Id
                                        xTarget.Add(xSubNode)
                                    Else
                                        xTarget.Element("requestbillingtype").Value = _Id
                                    End If
                            End Select

                        ' SLAs carry their engagement per SLA, found by subitemid, unlike the
                        ' request processing rules, whose engagement sits on the wrapper.
                        Case "engagementrequestsla"
                            ' Every SLA field is found through the SLA's own index. Wrapper-level
                            ' children of <engagementrequestslas> are not filled here.
                            Select Case _name
                                ' An SLA's customer gets an <id> child and is skipped when the SLA
                                ' has no <customer>.
                                Case "customer"
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementrequestslas/engagementrequestsla[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing OrElse xTarget.Element("customer") Is Nothing Then Continue For
                                    If xTarget.Element("customer").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Element("customer").Add(xSubNode)
                                    Else
                                        xTarget.Element("customer").Element("id").Value = _Id
                                    End If

                                ' Each SLA's engagement is checked on its own against _Sub_EngId.
                                ' Two SLAs with different engagement ids give one error per SLA
                                ' that differs from the first value stored.
                                Case "engagement"
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementrequestslas/engagementrequestsla[index=" & _SubItemId & "]")
                                    ' An SLA without an <engagement> child neither sets nor
                                    ' tests _Sub_EngId.
                                    If xTarget Is Nothing OrElse xTarget.Element("engagement") Is Nothing Then Continue For
                                    If _Sub_EngId = "" Then
                                        _Sub_EngId = _Id
                                    Else
                                        If _Sub_EngId <> _Id Then
                                            CPEx.SetError(ECPAlert.Api_SubObject_EngId_Mismatch, "The sub-object engagement ids should match.", True, "")
                                        End If
                                    End If
                                    If xTarget.Element("engagement").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Element("engagement").Add(xSubNode)
                                    Else
                                        xTarget.Element("engagement").Element("id").Value = _Id
                                    End If

                                ' The SLA's priority is filled with an <id> child. It is not
                                ' written as plain text.
                                Case "priority"
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementrequestslas/engagementrequestsla[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing OrElse xTarget.Element("priority") Is Nothing Then Continue For
                                    If xTarget.Element("priority").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Element("priority").Add(xSubNode)
                                    Else
                                        xTarget.Element("priority").Element("id").Value = _Id
                                    End If

                                ' Example: subitemid "2" and id "2200" fill the <product> of SLA
                                ' 2. The product entries under <engagementproducts> are untouched.
                                Case "product"
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementrequestslas/engagementrequestsla[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing OrElse xTarget.Element("product") Is Nothing Then Continue For
                                    If xTarget.Element("product").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Element("product").Add(xSubNode)
                                    Else
                                        xTarget.Element("product").Element("id").Value = _Id
                                    End If

                                ' Requesttype and timezone on an SLA take the id as their own
                                ' text and are created when missing.
                                Case "requesttype"
                                    ' On an SLA, requesttype is written as text, the same as on
                                    ' request processing rules. The two are separate elements
                                    ' under separate wrappers.
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementrequestslas/engagementrequestsla[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing Then Continue For
                                    If xTarget.Element("requesttype") Is Nothing Then
                                        xSubNode = New XElement("requesttype")
                                        xSubNode.Value = _Id
                                        xTarget.Add(xSubNode)
                                    Else
                                        xTarget.Element("requesttype").Value = _Id
                                    End If

                                ' Example: id "35" with subitemid "1" leaves
                                ' <timezone>35</timezone> on SLA 1, replacing any text the caller
                                ' sent there.
                                Case "timezone"
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementrequestslas/engagementrequestsla[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing Then Continue For
                                    If xTarget.Element("timezone") Is Nothing Then
                                        xSubNode = New XElement("timezone")
                                        xSubNode.Value = _Id
                                        xTarget.Add(xSubNode)
                                    Else
                                        xTarget.Element("timezone").Value = _Id
                                    End If

                            End Select

                        ' Split-bill rules hold the main engagement on the wrapper
                        ' <engagementsplitbillingrules>, filled once without a subitemid.
                        ' Customer and main contact are per rule.
                        Case "engagementsplitbillingrule"
                            ' Split-bill rules support mainengagement on the wrapper, and customer
                            ' and maincontact per rule. A row for any other field changes nothing.
                            Select Case _name
                                ' The split-bill main engagement is looked up with Element, so
                                ' only a <engagementsplitbillingrules> wrapper directly under
                                ' xmlNode is considered.
                                Case "mainengagement"
                                    ' The wrapper and its <mainengagement> must both exist
                                    ' before the consistency check is reached.
                                    If xmlNode.Element("engagementsplitbillingrules") Is Nothing OrElse xmlNode.Element("engagementsplitbillingrules").Element("mainengagement") Is Nothing Then Continue For
                                    If _Sub_EngId = "" Then
                                        _Sub_EngId = _Id
                                    Else
                                        If _Sub_EngId <> _Id Then
                                            CPEx.SetError(ECPAlert.Api_SubObject_EngId_Mismatch, "The sub-object engagement ids should match.", True, "")
                                        End If
                                    End If
                                    If xmlNode.Element("engagementsplitbillingrules").Element("mainengagement").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xmlNode.Element("engagementsplitbillingrules").Element("mainengagement").Add(xSubNode)
                                    Else
                                        xmlNode.Element("engagementsplitbillingrules").Element("mainengagement").Element("id").Value = _Id
                                    End If

                                ' A split-bill rule's customer is found by subitemid through the
                                ' // search, so a rule anywhere in the document can match.
                                Case "customer"
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementsplitbillingrules/engagementsplitbillingrule[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing OrElse xTarget.Element("customer") Is Nothing Then Continue For
                                    If xTarget.Element("customer").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Element("customer").Add(xSubNode)
                                    Else
                                        xTarget.Element("customer").Element("id").Value = _Id
                                    End If

                                ' The rule's main contact is separate from the engagement's own
                                ' <maincontact>. Only rows with this object part reach it.
                                Case "maincontact"
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementsplitbillingrules/engagementsplitbillingrule[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing OrElse xTarget.Element("maincontact") Is Nothing Then Continue For
                                    If xTarget.Element("maincontact").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Element("maincontact").Add(xSubNode)
                                    Else
                                        xTarget.Element("maincontact").Element("id").Value = _Id
                                    End If

                            End Select

                        ' Fixed-fee split-bill overrides follow the rules' layout: the main
                        ' engagement sits on the wrapper, and the other fields sit on each
                        ' override, found by subitemid.
                        Case "engagementfixedfeesplitbilloverride"
                            ' These overrides support mainengagement on the wrapper, and customer,
                            ' engagementfixedfee and maincontact per override.
                            Select Case _name
                                ' The override wrapper's main engagement is compared with <>
                                ' against _Sub_EngId before its <id> is written, and the write
                                ' happens whether or not they match.
                                Case "mainengagement"
                                    If xmlNode.Element("engagementfixedfeesplitbilloverrides") Is Nothing OrElse xmlNode.Element("engagementfixedfeesplitbilloverrides").Element("mainengagement") Is Nothing Then Continue For
                                    If _Sub_EngId = "" Then
                                        _Sub_EngId = _Id
                                    Else
                                        If _Sub_EngId <> _Id Then
                                            CPEx.SetError(ECPAlert.Api_SubObject_EngId_Mismatch, "The sub-object engagement ids should match.", True, "")
                                        End If
                                    End If
                                    If xmlNode.Element("engagementfixedfeesplitbilloverrides").Element("mainengagement").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xmlNode.Element("engagementfixedfeesplitbilloverrides").Element("mainengagement").Add(xSubNode)
                                    Else
                                        xmlNode.Element("engagementfixedfeesplitbilloverrides").Element("mainengagement").Element("id").Value = _Id
                                    End If

                                ' Example: subitemid "1" and id "1001" fill the <customer> of
                                ' override 1 under the fixed-fee override wrapper.
                                Case "customer"
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementfixedfeesplitbilloverrides/engagementfixedfeesplitbilloverride[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing OrElse xTarget.Element("customer") Is Nothing Then Continue For
                                    If xTarget.Element("customer").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Element("customer").Add(xSubNode)
                                    Else
                                        xTarget.Element("customer").Element("id").Value = _Id
                                    End If

                                ' The override points at a fixed fee through an <id> child
                                ' under <engagementfixedfee>.
                                Case "engagementfixedfee"
                                    ' This fills the override's own <engagementfixedfee> child. It
                                    ' is not the fixed fee entries under <engagementfixedfees>.
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementfixedfeesplitbilloverrides/engagementfixedfeesplitbilloverride[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing OrElse xTarget.Element("engagementfixedfee") Is Nothing Then Continue For
                                    If xTarget.Element("engagementfixedfee").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Element("engagementfixedfee").Add(xSubNode)
                                    Else
                                        xTarget.Element("engagementfixedfee").Element("id").Value = _Id
                                    End If

                                ' An override's main contact is filled only when present. Nothing
                                ' is created when it is missing.
                                Case "maincontact"
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementfixedfeesplitbilloverrides/engagementfixedfeesplitbilloverride[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing OrElse xTarget.Element("maincontact") Is Nothing Then Continue For
                                    If xTarget.Element("maincontact").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Element("maincontact").Add(xSubNode)
                                    Else
                                        xTarget.Element("maincontact").Element("id").Value = _Id
                                    End If

                            End Select

                        ' Product split-bill overrides: the main engagement sits on the
                        ' wrapper, and customer, engagement product and main contact sit on
                        ' each override.
                        Case "engagementproductsplitbilloverride"
                            ' Product overrides support mainengagement on the wrapper, and
                            ' customer, engagementproduct and maincontact per override.
                            Select Case _name
                                ' The product override wrapper's main engagement takes part in the
                                ' same check as every other sub-object engagement.
                                Case "mainengagement"
                                    If xmlNode.Element("engagementproductsplitbilloverrides") Is Nothing OrElse xmlNode.Element("engagementproductsplitbilloverrides").Element("mainengagement") Is Nothing Then Continue For
                                    If _Sub_EngId = "" Then
                                        _Sub_EngId = _Id
                                    Else
                                        If _Sub_EngId <> _Id Then
                                            CPEx.SetError(ECPAlert.Api_SubObject_EngId_Mismatch, "The sub-object engagement ids should match.", True, "")
                                        End If
                                    End If
                                    If xmlNode.Element("engagementproductsplitbilloverrides").Element("mainengagement").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xmlNode.Element("engagementproductsplitbilloverrides").Element("mainengagement").Add(xSubNode)
                                    Else
                                        xmlNode.Element("engagementproductsplitbilloverrides").Element("mainengagement").Element("id").Value = _Id
                                    End If

                                ' The product override's customer is found by its own index under
                                ' <engagementproductsplitbilloverrides>.
                                Case "customer"
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementproductsplitbilloverrides/engagementproductsplitbilloverride[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing OrElse xTarget.Element("customer") Is Nothing Then Continue For
                                    If xTarget.Element("customer").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Element("customer").Add(xSubNode)
                                    Else
                                        xTarget.Element("customer").Element("id").Value = _Id
                                    End If
                                ' The override points at a product through an <id> child under
                                ' <engagementproduct>.
                                Case "engagementproduct"
                                    ' Example: subitemid "2" and id "700" put <id>700</id> inside
                                    ' the <engagementproduct> of product override 2.
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementproductsplitbilloverrides/engagementproductsplitbilloverride[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing OrElse xTarget.Element("engagementproduct") Is Nothing Then Continue For
                                    If xTarget.Element("engagementproduct").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Element("engagementproduct").Add(xSubNode)
                                    Else
                                        xTarget.Element("engagementproduct").Element("id").Value = _Id
                                    End If
                                ' The main contact of a product override is filled per override
                                ' and skipped when that child is absent.
                                Case "maincontact"
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementproductsplitbilloverrides/engagementproductsplitbilloverride[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing OrElse xTarget.Element("maincontact") Is Nothing Then Continue For
                                    If xTarget.Element("maincontact").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Element("maincontact").Add(xSubNode)
                                    Else
                                        xTarget.Element("maincontact").Element("id").Value = _Id
                                    End If

                            End Select

                        ' Fixed-fee item split-bill overrides: the main engagement sits on the
                        ' wrapper, and the other references sit on each override, including
                        ' its parent fee.
                        Case "engagementfixedfeeitemsplitbilloverride"
                            ' Fixed-fee item overrides support mainengagement on the wrapper, and
                            ' customer, engagementfixedfee, maincontact and parentfixedfee per
                            ' override.
                            Select Case _name
                                ' The wrapper's main engagement is compared with _Sub_EngId using
                                ' <>, then written.
                                Case "mainengagement"
                                    If xmlNode.Element("engagementfixedfeeitemsplitbilloverrides") Is Nothing OrElse xmlNode.Element("engagementfixedfeeitemsplitbilloverrides").Element("mainengagement") Is Nothing Then Continue For
                                    If _Sub_EngId = "" Then
                                        _Sub_EngId = _Id
                                    Else
                                        If _Sub_EngId <> _Id Then
                                            CPEx.SetError(ECPAlert.Api_SubObject_EngId_Mismatch, "The sub-object engagement ids should match.", True, "")
                                        End If
                                    End If
                                    If xmlNode.Element("engagementfixedfeeitemsplitbilloverrides").Element("mainengagement").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xmlNode.Element("engagementfixedfeeitemsplitbilloverrides").Element("mainengagement").Add(xSubNode)
                                    Else
                                        xmlNode.Element("engagementfixedfeeitemsplitbilloverrides").Element("mainengagement").Element("id").Value = _Id
                                    End If

                                ' The customer of a fixed-fee item override is filled only when
                                ' the override has a <customer> element.
                                Case "customer"
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementfixedfeeitemsplitbilloverrides/engagementfixedfeeitemsplitbilloverride[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing OrElse xTarget.Element("customer") Is Nothing Then Continue For
                                    If xTarget.Element("customer").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Element("customer").Add(xSubNode)
                                    Else
                                        xTarget.Element("customer").Element("id").Value = _Id
                                    End If
                                ' This fills the override's own <engagementfixedfee> reference.
                                ' The fixed-fee split-bill overrides above sit under a different
                                ' wrapper and are not touched.
                                Case "engagementfixedfee"
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementfixedfeeitemsplitbilloverrides/engagementfixedfeeitemsplitbilloverride[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing OrElse xTarget.Element("engagementfixedfee") Is Nothing Then Continue For
                                    If xTarget.Element("engagementfixedfee").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Element("engagementfixedfee").Add(xSubNode)
                                    Else
                                        xTarget.Element("engagementfixedfee").Element("id").Value = _Id
                                    End If
                                ' A fixed-fee item override's main contact is filled per override
                                ' by its index.
                                Case "maincontact"
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementfixedfeeitemsplitbilloverrides/engagementfixedfeeitemsplitbilloverride[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing OrElse xTarget.Element("maincontact") Is Nothing Then Continue For
                                    If xTarget.Element("maincontact").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Element("maincontact").Add(xSubNode)
                                    Else
                                        xTarget.Element("maincontact").Element("id").Value = _Id
                                    End If

                                ' The parent fee is resolved per override, by the override's
                                ' own index.
                                Case "parentfixedfee"
                                    ' Example: subitemid "1" and id "501" put <id>501</id> under
                                    ' the <parentfixedfee> of override 1. The fixed fee items' own
                                    ' <parentfixedfee> children are untouched.
                                    _SubItemId = (dsIds.Tables(0).Rows(nt)("subitemid")).ToString
                                    xTarget = xmlNode.XPathSelectElement("//engagementfixedfeeitemsplitbilloverrides/engagementfixedfeeitemsplitbilloverride[index=" & _SubItemId & "]")
                                    If xTarget Is Nothing OrElse xTarget.Element("parentfixedfee") Is Nothing Then Continue For
                                    If xTarget.Element("parentfixedfee").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xTarget.Element("parentfixedfee").Add(xSubNode)
                                    Else
                                        xTarget.Element("parentfixedfee").Element("id").Value = _Id
                                    End If

                            End Select

                        ' Work location is a single sub-object, the direct child
                        ' <engagementworklocation>, with no subitemid.
                        Case "engagementworklocation"
                            ' Every lookup here uses Element, so only the first
                            ' <engagementworklocation> directly under xmlNode is filled.
                            Select Case _name
                                ' Example: id "14" for
                                ' "engagementworklocation.defaultworklocationgroup" adds
                                ' <id>14</id> inside that element, or overwrites an existing <id>.
                                Case "defaultworklocationgroup"
                                    If xmlNode.Element("engagementworklocation") Is Nothing OrElse xmlNode.Element("engagementworklocation").Element("defaultworklocationgroup") Is Nothing Then Continue For
                                    If xmlNode.Element("engagementworklocation").Element("defaultworklocationgroup").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xmlNode.Element("engagementworklocation").Element("defaultworklocationgroup").Add(xSubNode)
                                    Else
                                        xmlNode.Element("engagementworklocation").Element("defaultworklocationgroup").Element("id").Value = _Id
                                    End If

                                ' The default work location is separate from the default work
                                ' location group, and each is filled only when present.
                                Case "defaultworklocation"
                                    If xmlNode.Element("engagementworklocation") Is Nothing OrElse xmlNode.Element("engagementworklocation").Element("defaultworklocation") Is Nothing Then Continue For
                                    If xmlNode.Element("engagementworklocation").Element("defaultworklocation").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xmlNode.Element("engagementworklocation").Element("defaultworklocation").Add(xSubNode)
                                    Else
                                        xmlNode.Element("engagementworklocation").Element("defaultworklocation").Element("id").Value = _Id
                                    End If

                                ' The engagement here also takes part in the one-engagement
                                ' check, and only when the caller sent it.
                                Case "engagement"
                                    ' This engagement is compared with <>, so a mismatch with an
                                    ' earlier sub-object engagement adds an error before the id is
                                    ' written.
                                    If xmlNode.Element("engagementworklocation") Is Nothing OrElse xmlNode.Element("engagementworklocation").Element("engagement") Is Nothing Then Continue For
                                    If _Sub_EngId = "" Then
                                        _Sub_EngId = _Id
                                    Else
                                        If _Sub_EngId <> _Id Then
                                            CPEx.SetError(ECPAlert.Api_SubObject_EngId_Mismatch, "The sub-object engagement ids should match.", True, "")
                                        End If
                                    End If
                                    If xmlNode.Element("engagementworklocation").Element("engagement").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xmlNode.Element("engagementworklocation").Element("engagement").Add(xSubNode)
                                    Else
                                        xmlNode.Element("engagementworklocation").Element("engagement").Element("id").Value = _Id
                                    End If

                            End Select

                        ' Work code is a single sub-object, the direct child
                        ' <engagementworkcode>, with no subitemid.
                        Case "engagementworkcode"
                            ' Work code handling mirrors work location: only the first
                            ' <engagementworkcode> directly under xmlNode is used.
                            Select Case _name
                                ' The default work code category gets an <id> child. It is never
                                ' created when missing.
                                Case "defaultworkcodecategory"
                                    If xmlNode.Element("engagementworkcode") Is Nothing OrElse xmlNode.Element("engagementworkcode").Element("defaultworkcodecategory") Is Nothing Then Continue For
                                    If xmlNode.Element("engagementworkcode").Element("defaultworkcodecategory").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xmlNode.Element("engagementworkcode").Element("defaultworkcodecategory").Add(xSubNode)
                                    Else
                                        xmlNode.Element("engagementworkcode").Element("defaultworkcodecategory").Element("id").Value = _Id
                                    End If

                                ' Example: id "88" for "engagementworkcode.defaultworkcode" fills
                                ' <defaultworkcode> under <engagementworkcode> with <id>88</id>.
                                Case "defaultworkcode"
                                    If xmlNode.Element("engagementworkcode") Is Nothing OrElse xmlNode.Element("engagementworkcode").Element("defaultworkcode") Is Nothing Then Continue For
                                    If xmlNode.Element("engagementworkcode").Element("defaultworkcode").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xmlNode.Element("engagementworkcode").Element("defaultworkcode").Add(xSubNode)
                                    Else
                                        xmlNode.Element("engagementworkcode").Element("defaultworkcode").Element("id").Value = _Id
                                    End If

                                ' The engagement here also takes part in the one-engagement
                                ' check, and only when the caller sent it.
                                Case "engagement"
                                    ' This is the last engagement reference checked against
                                    ' _Sub_EngId. It follows the same set-or-compare steps as the
                                    ' others.
                                    If xmlNode.Element("engagementworkcode") Is Nothing OrElse xmlNode.Element("engagementworkcode").Element("engagement") Is Nothing Then Continue For
                                    If _Sub_EngId = "" Then
                                        _Sub_EngId = _Id
                                    Else
                                        If _Sub_EngId <> _Id Then
                                            CPEx.SetError(ECPAlert.Api_SubObject_EngId_Mismatch, "The sub-object engagement ids should match.", True, "")
                                        End If
                                    End If
                                    If xmlNode.Element("engagementworkcode").Element("engagement").Element("id") Is Nothing Then
                                        xSubNode = New XElement("id")
                                        xSubNode.Value = _Id
                                        xmlNode.Element("engagementworkcode").Element("engagement").Add(xSubNode)
                                    Else
                                        xmlNode.Element("engagementworkcode").Element("engagement").Element("id").Value = _Id
                                    End If

                            End Select

                    End Select
                    ' Only rows that were not skipped reach this point. Every Case assigns
                    ' xTarget before using it, so clearing it has no effect on the next row.
                    xTarget = Nothing
                    ' Rows that matched no Case also pass through here. For them both resets have
                    ' no effect.
                    xSubNode = Nothing
                Next
            End If

            ' This step runs whether or not dsIds had rows, but not after an exception in the
            ' loop.
            If Not xmlNode.Element("udf") Is Nothing Then
                ' The lookup is given System.Xml nodes, so the LINQ elements are read into an
                ' XmlDocument first. The filter is set only from <additionalinfo> and
                ' otherwise stays Nothing.
                If Not xmlNode.Element("additionalinfo") Is Nothing Then filter = New Xml.XmlDocument().ReadNode(xmlNode.Element("additionalinfo").CreateReader)
                ' The connection is assigned right before the call, each time a <udf> element
                ' is present.
                _oLookup.CPConnection = mCPCon
                ' ReadNode copies the <udf> element into a new node owned by a fresh XmlDocument
                ' but not inserted in it. Changes made to this copy do not reach xmlNode until the
                ' ReplaceWith below.
                Dim xmlRequest = New XmlDocument().ReadNode(xmlNode.Element("udf").CreateReader)
                ' The result is whatever the call leaves in xmlRequest: that node, not a
                ' return value, is read back and put into the XML below.
                _oLookup.GetUDFCodeByDescription(xmlRequest, filter)
                ' If the lookup leaves xmlRequest in a form that XElement.Parse rejects, the
                ' exception goes to the Catch. xmlNode then keeps its original <udf>, because the
                ' replacement below is never reached.
                Dim xNode As XElement = XElement.Parse(xmlRequest.OuterXml.ToString)
                ' Only the first <udf> child of xmlNode is replaced. The new element is parsed
                ' from xmlRequest, so anything the lookup removed from the request is gone
                ' from the XML too.
                xmlNode.Element("udf").ReplaceWith(xNode)
                ' Setting xNode and xmlRequest to Nothing only drops these local references. The
                ' new <udf> stays in the tree, because ReplaceWith has already attached it.
                xNode = Nothing
                xmlRequest = Nothing
            End If
        Catch ex As Exception
            ' Any exception ends the pass: a bad tagname, a missing column, an invalid XPath
            ' or a failing UDF lookup. The remaining rows and the UDF step are not run, and
            ' changes already made to xmlNode stay in place.
            CPEx.CopyError(ex, True)
        Finally
            ' Runs on success and failure alike. What CPEx collected is passed to mCPEx before
            ' the logs are written, and CPEx is disposed only after it has served as the
            ' source of that copy.
            mCPEx.CopyError(CPEx, False)
            ' WriteLogs runs after the copy above, on every exit path, whether the pass succeeded
            ' or ended in the Catch.
            mCPEx.WriteLogs(False)
            ' Every way out of the Try, including the path through the Catch, reaches this line,
            ' so the clone made at the top is disposed once per call.
            CPEx.Dispose()
        End Try
    End Sub

#End Region

End Class
