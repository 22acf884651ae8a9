' Lets external and COM callers read, load and save the split billing rules of a main engagement,
' each rule exchanged as an engsplitbillingrule XML element. Reading builds a DataSet from a
' name-value list in GetByEngagementId, and toXML writes it in the shape of
' _SplitBillingRuleXMLTemplate, the same shape xmlToArray parses, so stored rules can be read back
' as objects. Save parses both the request XML and the stored rules into arrays of this class with
' xmlToArray. validateAll then checks the request, matches it against the stored rules and fills
' arrApiEngSplitBillingRulesForSave, which PopulateSplitBillingRules applies to the engagement
' business object before it is saved under an engagement lock. TransXMLForSave and
' SetPropertiesByXML turn rule elements from an engagement-level caller into this XML shape or
' into this object's properties. Most methods record errors on a clone of mCPEx and copy them back
' to mCPEx in their Finally block.
Imports System.EnterpriseServices
Imports System.Security.Permissions
Imports System.Resources
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Xml
Imports System.Runtime.Serialization
Imports System.Reflection
Imports ADODB
Imports Albezo.Base.UIBase

Imports CPSplitBillingRule = Albezo.BusinessServices.Engagement.SplitBillingRuleEntity

Imports CPEngagement = Albezo.BusinessServices.Engagement.EngagementEntity

''' <summary>
''' The class serves two roles: it is the COM-visible facade whose methods do the work, and each of
''' its instances is also one rule record inside the arrays that xmlToArray builds and validateAll
''' merges. The Guid attribute repeats the ClassId constant.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual), _
Guid("851F6965-7A00-49a4-83F6-B068B1CD1A0E")> _
Public Class ApiEngSplitBillingRule
    Inherits APIBase
    Implements Base.BusinessBase.IEngSplitBillingRuleBase

    Friend Const ClassId As [String] = "851F6965-7A00-49a4-83F6-B068B1CD1A0E"
    Const _Entity As Albezo.CommonServices.Enumerations.CPEntity = Albezo.CommonServices.Enumerations.CPEntity.EngSplitBillingRule
    Const _mVersion As [String] = "15.00"
    Private Const _ExternalClient As Boolean = True

    ''' <summary>
    ''' Filled only by GetById from the stored record; OnDeserialized replaces a Nothing value with
    ''' an empty Signature.
    ''' </summary>
    Public Property CreatedBy() As Albezo.CommonServices.DataTypes.Signature Implements Base.BusinessBase.IEngSplitBillingRuleBase.CreatedBy
        Get
            Return _CreatedBy
        End Get
        Set(ByVal value As Albezo.CommonServices.DataTypes.Signature)
            _CreatedBy = value
        End Set
    End Property

    ''' <summary>
    ''' xmlToArray sets this from the deleted element and GetById forces it to False. validateAll
    ''' copies it onto the matched stored rule and leaves deleted rows out of the percentage total,
    ''' and PopulateSplitBillingRules removes the engagement's rule when it is True.
    ''' </summary>
    Public Property Deleted() As Boolean Implements Base.BusinessBase.IEngSplitBillingRuleBase.Deleted
        Get
            Return _Deleted
        End Get
        Set(ByVal value As Boolean)
            _Deleted = value
        End Set
    End Property

    'NOTE, Currently Datasource doesn't support delete, by not using deletable properties below to simplify setting up interface and interop. Add later if necessary.
    Public ReadOnly Property Entity() As Albezo.CommonServices.Enumerations.CPEntity Implements Base.BusinessBase.IEngSplitBillingRuleBase.Entity
        Get
            Return _Entity
        End Get
    End Property

    Public ReadOnly Property mVersion() As [String] Implements Base.BusinessBase.IEngSplitBillingRuleBase.mVersion
        Get
            Return _mVersion
        End Get
    End Property

    Public Property UpdatedBy() As Albezo.CommonServices.DataTypes.Signature Implements Base.BusinessBase.IEngSplitBillingRuleBase.UpdatedBy
        Get
            Return _UpdatedBy
        End Get
        Set(ByVal value As Albezo.CommonServices.DataTypes.Signature)
            _UpdatedBy = value
        End Set
    End Property

    Private _CreatedBy As Albezo.CommonServices.DataTypes.Signature
    Private _UpdatedBy As Albezo.CommonServices.DataTypes.Signature
    Private _Deleted As Boolean
    ''' <summary>
    ''' Only GetXMLStructure assigns this in this class, setting it to GetStruct.
    ''' </summary>
    Private _mAction As Base.BusinessBase.CPObjectAction
    Private _MainEngagementId As String
    Private _MainEngagementCustomerId As String
    Private _MainEngagemenContactId As String
    ''' <summary>
    ''' Written by validateAll with the summed percentage of all rules that remain after the request
    ''' is applied.
    ''' </summary>
    Private _SplitBillingPercentageTotal As Decimal
    ''' <summary>
    ''' Output of TransXMLForSave, in the root/engsplitbillingrule shape that xmlToArray reads;
    ''' Friend so the calling code can pick it up.
    ''' </summary>
    Friend _sXmlEngSplitBillingRules As String = String.Empty
    ''' <summary>
    ''' Built by validateAll and read by PopulateSplitBillingRules, so validateAll must run first on
    ''' the same instance; it is re-dimensioned on each validateAll call.
    ''' </summary>
    Private arrApiEngSplitBillingRulesForSave() As ApiEngSplitBillingRule
    ''' <summary>
    ''' Set by SetPropertiesByXML through ConvertAction and read there to decide whether a blank id
    ''' should fall back to the current SplitEngagementId.
    ''' </summary>
    Friend _Action As Base.BusinessBase.CPObjectAction
    ''' <summary>
    ''' Only meaningful on stored rules: validateAll sets it when a request row names the rule.
    ''' Stored rules left False are kept, so they count toward the total and the duplicate check.
    ''' </summary>
    Private _Exist As Boolean
    ''' <summary>
    ''' One engsplitbillingrule element with empty children. toXML clones the inner element for each
    ''' row, and GetXMLStructure returns the text unchanged. The child names must match the .Item
    ''' lookups in xmlToArray.
    ''' </summary>
    Private _SplitBillingRuleXMLTemplate As String = "<root>" & _
                                        "<engsplitbillingrule>" & _
                                            "<splitengagementid/>" & _
                                            "<customerid/>" & _
                                            "<customername/>" & _
                                            "<maincontactid/>" & _
                                            "<maincontactname/>" & _
                                            "<percentage/>" & _
                                            "<deleted/>" & _
                                        "</engsplitbillingrule>" & _
                                    "</root>"


    ''' <summary>
    ''' Kept in mCPVars under the metadata registered by setMetadataFields. A blank value marks a
    ''' new rule for validateAll and PopulateSplitBillingRules, while a non-blank value must name a
    ''' stored rule.
    ''' </summary>
    Public Property SplitEngagementId() As String _
        Implements Base.BusinessBase.IEngSplitBillingRuleBase.SplitEngagementId
        Get
            Return mCPVars.GetProperty("SplitEngagementId")
        End Get
        Set(ByVal value As String)
            mCPVars.SetProperty("SplitEngagementId", DbType.String, value, String.Empty, String.Empty, False)
        End Set
    End Property

    ''' <summary>
    ''' The key ApiEngagement matches this child against, in lower case like the XML ids it reads.
    ''' </summary>
    Friend ReadOnly Property Id() As String
        Get
            Return LCase(SplitEngagementId)
        End Get
    End Property

    ''' <summary>
    ''' initial assigns a fresh Identity, so xmlToArray and GetById can set .Id directly on a new
    ''' instance without a Nothing check.
    ''' </summary>
    Public Property Customer() As Albezo.CommonServices.DataTypes.Identity _
        Implements Base.BusinessBase.IEngSplitBillingRuleBase.Customer
        Get
            Return mCPVars.GetProperty("Customer")
        End Get
        Set(ByVal value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("Customer", value, String.Empty, String.Empty)
        End Set

    End Property

    Public Property MainContact() As Albezo.CommonServices.DataTypes.Identity _
        Implements Base.BusinessBase.IEngSplitBillingRuleBase.MainContact
        Get
            Return mCPVars.GetProperty("MainContact")
        End Get
        Set(ByVal value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("MainContact", value, String.Empty, String.Empty)
        End Set
    End Property

    Public Property MainEngagement() As Albezo.CommonServices.DataTypes.Identity _
        Implements Base.BusinessBase.IEngSplitBillingRuleBase.MainEngagement
        Get
            Return mCPVars.GetProperty("MainEngagement")
        End Get
        Set(ByVal value As Albezo.CommonServices.DataTypes.Identity)
            mCPVars.SetProperty("MainEngagement", value, String.Empty, String.Empty)
        End Set
    End Property

    ''' <summary>
    ''' PopulateSplitBillingRules copies this value to the engagement rule only when it differs from
    ''' Decimal.MinValue.
    ''' </summary>
    Public Property Percentage() As Decimal _
        Implements Base.BusinessBase.IEngSplitBillingRuleBase.Percentage
        Get
            Return mCPVars.GetProperty("Percentage")
        End Get
        Set(ByVal value As Decimal)
            mCPVars.SetProperty("Percentage", DbType.Decimal, value, String.Empty, String.Empty, False)
        End Set
    End Property

    ''' <summary>
    ''' Also called by SetPropertiesByXML when bNotInitialize is False, which replaces the three
    ''' identities with empty ones. mCPEx must already exist, which is why New creates it before
    ''' calling this method.
    ''' </summary>
    Protected Overrides Sub initial()
        MyBase.initial()
        mCPEx.SetSource(New StackFrame())
        setMetadataFields()
        Customer = New Albezo.CommonServices.DataTypes.Identity
        MainContact = New Albezo.CommonServices.DataTypes.Identity
        MainEngagement = New Albezo.CommonServices.DataTypes.Identity()
    End Sub
    ''' <summary>
    ''' Only SplitEngagementId and Percentage get metadata; the three Identity properties are stored
    ''' through the SetProperty overload that takes no DbType.
    ''' </summary>
    Private Sub setMetadataFields()
        With mCPVars
            .SetMetadata("SplitEngagementId", "SplitEngagementId", "splitengagementid", DbType.String)
            .SetMetadata("Percentage", "Percentage", "percentage", DbType.Decimal)
        End With
    End Sub

    ''' <summary>
    ''' Returns True when two live rules would share a customer. This covers any pair of non-deleted
    ''' request rows with equal Customer.Id, and any non-deleted request row whose customer matches
    ''' a stored rule that the request does not name. Example: request customers C1, C2, C1, none
    ''' deleted, gives True on the first and third rows. A stored C3 rule left unnamed plus a new
    ''' request row for C3 also gives True. Returns False when nothing matches or an exception is
    ''' caught.
    ''' </summary>
    Private Function checkDuplicateSplitRule(ByVal arrApiEngSplitBillingRule As ApiEngSplitBillingRule(), Optional ByVal arrOriginalApiEngSplitBillingRule As ApiEngSplitBillingRule() = Nothing) As Boolean
        Dim clonedEx As ApiException = mCPEx.Clone()
        clonedEx.SetSource(New StackFrame)
        Try
            If arrApiEngSplitBillingRule IsNot Nothing AndAlso arrApiEngSplitBillingRule.Length > 0 Then
                Dim sCustomerId As String
                For l1 As Integer = 0 To arrApiEngSplitBillingRule.Length - 1 Step 1
                    With arrApiEngSplitBillingRule(l1)
                        ' A deleted row is skipped as the first member of a pair, and the inner
                        ' test skips it as the second, so deleting one copy of a customer clears
                        ' the duplicate.
                        If Not .Deleted Then
                            sCustomerId = .Customer.Id
                            For l2 As Integer = l1 + 1 To arrApiEngSplitBillingRule.Length - 1 Step 1
                                With arrApiEngSplitBillingRule(l2)
                                    If Not .Deleted And (.Customer.Id = sCustomerId) Then
                                        'This customer on split billing rule is duplicated.
                                        Return True
                                    End If
                                End With
                            Next

                            ' Only stored rules with _Exist False are compared, because a stored
                            ' rule that the request names is represented by its request row. This
                            ' relies on validateAll having set _Exist before calling this method.
                            If arrOriginalApiEngSplitBillingRule IsNot Nothing AndAlso arrOriginalApiEngSplitBillingRule.Length > 0 Then
                                For l2 As Integer = 0 To arrOriginalApiEngSplitBillingRule.Length - 1 Step 1
                                    With arrOriginalApiEngSplitBillingRule(l2)
                                        If Not ._Exist And (.Customer.Id = sCustomerId) Then
                                            'This customer on split billing rule is duplicated.
                                            Return True
                                        End If
                                    End With
                                Next
                            End If
                        End If
                    End With
                Next
            End If

        Catch ex As Exception
            checkDuplicateSplitRule = False
            clonedEx.CopyError(ex, True)
        Finally
            If clonedEx.HasError() Then
                clonedEx.WriteLogs(False)
            End If
            clonedEx = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Turns the rows of the first table into one engsplitbillingrule element each under root and
    ''' returns the XML text. Returns an empty string when the DataSet is Nothing, has no table, has
    ''' no rows or conversion throws.
    ''' </summary>
    Private Function toXML(ByVal dsEngSplitBillingRule As DataSet) As String
        Dim clonedEx As ApiException = mCPEx.Clone
        Dim frame As StackFrame = New StackFrame()
        clonedEx.SetSource(frame)
        frame = Nothing

        Dim xmlOneEng As XmlDocument = New XmlDocument
        Try
            mCPEx.SetLogs(CPLogLevelType.Info, "rstEngSplitBillingRule", "Engagement split billing rule record set: ")

            If Not dsEngSplitBillingRule Is Nothing AndAlso dsEngSplitBillingRule.Tables.Count > 0 AndAlso dsEngSplitBillingRule.Tables(0).Rows.Count > 0 Then
                ' The template is reloaded on every call, so each result starts with only the
                ' single empty element.
                xmlOneEng.LoadXml(_SplitBillingRuleXMLTemplate)

                Dim newEngSplitBillingRuleTemplate As XmlElement = xmlOneEng.DocumentElement

                'Find group node then clone
                Dim newEngSplitBillingRuleNode As XmlNode = xmlOneEng.SelectSingleNode("//engsplitbillingrule")
                Dim newChildEngagement As XmlNode
                Dim newChildEngagementChildNodes As XmlNodeList

                For Each row As DataRow In dsEngSplitBillingRule.Tables(0).Rows
                    ' Each row clones the still-empty template element, so values from one row
                    ' never carry into the next. Example: two rows yield two filled elements, and
                    ' the template itself is removed after the loop.
                    newChildEngagement = newEngSplitBillingRuleNode.Clone
                    newChildEngagementChildNodes = newChildEngagement.ChildNodes

                    For l As Integer = 0 To newChildEngagementChildNodes.Count - 1 Step 1
                        Select Case newChildEngagementChildNodes(l).Name
                            Case "splitengagementid"
                                ' DataTable column lookup ignores case, so these names match the
                                ' columns projected in GetByEngagementId. The customername value
                                ' comes from the column aliased Customer there.
                                newChildEngagementChildNodes(l).InnerText = COMUtility.DBNull2Empty(row.Item("splitengagementid").ToString, DbType.String)

                            Case "customerid"
                                newChildEngagementChildNodes(l).InnerText = COMUtility.DBNull2Empty(row.Item("customerid").ToString, DbType.String)

                            Case "customername"
                                newChildEngagementChildNodes(l).InnerText = COMUtility.DBNull2Empty(row.Item("customer").ToString, DbType.String)

                            Case "maincontactid"
                                newChildEngagementChildNodes(l).InnerText = COMUtility.DBNull2Empty(row.Item("maincontactid").ToString, DbType.String)

                            Case "maincontactname"
                                newChildEngagementChildNodes(l).InnerText = COMUtility.DBNull2Empty(row.Item("maincontactname").ToString, DbType.String)

                            Case "percentage"
                                newChildEngagementChildNodes(l).InnerText = row.Item("Percentage").ToString

                            Case "deleted"
                                ' Stored rules are written as not deleted, which is the state
                                ' validateAll expects for the originals it merges.
                                newChildEngagementChildNodes(l).InnerText = CStr(0)
                        End Select
                    Next

                    'appending child group element then remove template element
                    newEngSplitBillingRuleTemplate.AppendChild(newChildEngagement)
                Next
                'Remove template element
                newEngSplitBillingRuleTemplate.RemoveChild(newEngSplitBillingRuleNode)
                ' The template element is removed only after the loop because it is the source of
                ' every clone.
                toXML = xmlOneEng.InnerXml
            Else
                toXML = ""
            End If
        Catch ex As Exception
            clonedEx.CopyError(ex, False)
            toXML = ""
        Finally
            dsEngSplitBillingRule = Nothing
            mCPEx.CopyError(clonedEx, False)
            clonedEx.WriteLogs(False)
            clonedEx = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Checks the request rows, merges them with the stored rules and fills
    ''' arrApiEngSplitBillingRulesForSave for PopulateSplitBillingRules. Without stored rules, every
    ''' row must be new. With stored rules, rows with an id update or delete the matching rule, and
    ''' stored rules the request leaves out are carried along unchanged. Returns True whenever the
    ''' checks run to the end; each failed check is recorded as an error on clonedEx.
    ''' </summary>
    Private Function validateAll(ByVal arrApiEngSplitBillingRule As ApiEngSplitBillingRule(), Optional ByVal arrOriginalApiEngSplitBillingRule As ApiEngSplitBillingRule() = Nothing) As Boolean
        Dim clonedEx As ApiException = mCPEx.Clone()
        clonedEx.SetSource(New StackFrame)

        Dim i As Integer
        Dim j As Integer
        Dim SplitBillRuleCount As Integer
        Dim lError As Short
        Dim bFound As Boolean
        Dim dPercentageTotal As Decimal = 0
        Try
            ' Sized to the request; the update branch can grow the array later with ReDim Preserve
            ' for stored rules the request does not name.
            ReDim arrApiEngSplitBillingRulesForSave(arrApiEngSplitBillingRule.Length - 1)
            ' In Save this is Nothing when the engagement has no stored rules, because the empty
            ' XML from GetByMainEngagementId fails to parse in xmlToArray. Every row is then
            ' treated as an addition.
            If arrOriginalApiEngSplitBillingRule Is Nothing Then
                For i = 0 To arrApiEngSplitBillingRule.Length - 1
                    If Trim(arrApiEngSplitBillingRule(i).SplitEngagementId).Length <> 0 Then
                        clonedEx.SetError(-9, "This split billing rule does not exist. Remove the value of the splitengagementid for adding:" & arrApiEngSplitBillingRule(i).SplitEngagementId, True, "")
                    End If

                    'This verify deleted= 0
                    If arrApiEngSplitBillingRule(i).Deleted = True Then
                        clonedEx.SetError(-9, "This split billing rule does not exist, so it can be deleted. Set deleted to 0 in row " & i + 1, True, "")
                    End If

                    lError = validateMe(arrApiEngSplitBillingRule(i))
                    If lError <> 0 Then
                        clonedEx.SetError(lError, "Validation failed in row " & i + 1, True, "")
                    End If
                    ' In add-only mode every row counts toward the total, since a deleted row is
                    ' already an error here.
                    dPercentageTotal += arrApiEngSplitBillingRule(i).Percentage
                    arrApiEngSplitBillingRulesForSave(SplitBillRuleCount) = arrApiEngSplitBillingRule(i)
                    SplitBillRuleCount += 1
                Next
            Else
                For i = 0 To arrApiEngSplitBillingRule.Length - 1
                    bFound = False
                    'This verify splitengagementid= empty and deleted= 1 
                    If (Trim(arrApiEngSplitBillingRule(i).SplitEngagementId).Length = 0) And arrApiEngSplitBillingRule(i).Deleted = True Then
                        clonedEx.SetError(-9, "Deleted is on, but SplitEngagementId is not provided for in " & i + 1, True, "")
                    End If

                    If Trim(arrApiEngSplitBillingRule(i).SplitEngagementId).Length <> 0 Then
                        ' Matches by exact string equality. Both sides went through
                        ' COMUtility.ValidatedId in xmlToArray, so equal ids are written the same
                        ' way.
                        For j = 0 To arrOriginalApiEngSplitBillingRule.Length - 1
                            If arrOriginalApiEngSplitBillingRule(j).SplitEngagementId = arrApiEngSplitBillingRule(i).SplitEngagementId Then
                                bFound = True
                                Exit For
                            End If
                        Next
                        If bFound Then
                            ' After Exit For, j is the index of the matching stored rule. Marking
                            ' it here keeps it out of the carry-over loop below and out of the
                            ' duplicate check.
                            arrOriginalApiEngSplitBillingRule(j)._Exist = True
                            arrOriginalApiEngSplitBillingRule(j).Deleted = arrApiEngSplitBillingRule(i).Deleted
                        Else
                            clonedEx.SetError(-9, "This split engagement does not exist: " & arrApiEngSplitBillingRule(i).SplitEngagementId, True, "")
                        End If
                    End If

                    lError = validateMe(arrApiEngSplitBillingRule(i))
                    If lError <> 0 Then
                        clonedEx.SetError(lError, "Validation failed in row " & i + 1, True, "")
                    End If
                    ' Rows flagged for deletion drop out of the total. Example: stored A 30 and B
                    ' 70, with the request deleting B and setting A to 100, gives a total of 100.
                    If Not arrApiEngSplitBillingRule(i).Deleted Then
                        dPercentageTotal += arrApiEngSplitBillingRule(i).Percentage
                    End If

                    arrApiEngSplitBillingRulesForSave(SplitBillRuleCount) = arrApiEngSplitBillingRule(i)
                    SplitBillRuleCount += 1
                Next

                ' Stored rules that no request row names are kept and counted. Example: stored A
                ' 30 and B 70, and the request only changes A to 40. The total becomes 40 + 70 =
                ' 110 and error -354 is raised, so the request must also change or delete B.
                For j = 0 To arrOriginalApiEngSplitBillingRule.Length - 1
                    If Not arrOriginalApiEngSplitBillingRule(j)._Exist Then
                        dPercentageTotal += arrOriginalApiEngSplitBillingRule(j).Percentage
                        ReDim Preserve arrApiEngSplitBillingRulesForSave(SplitBillRuleCount)
                        arrApiEngSplitBillingRulesForSave(SplitBillRuleCount) = arrOriginalApiEngSplitBillingRule(j)
                        SplitBillRuleCount += 1
                    End If
                Next
            End If

            ' Only a total of exactly 0 (for example all rules deleted) or exactly 100 is
            ' accepted.
            If dPercentageTotal <> 0 And dPercentageTotal <> 100 Then clonedEx.SetError(-354, "", True, "")
            _SplitBillingPercentageTotal = dPercentageTotal
            ' Runs after the matching loop, because checkDuplicateSplitRule reads the _Exist flags
            ' set there.
            If checkDuplicateSplitRule(arrApiEngSplitBillingRule, arrOriginalApiEngSplitBillingRule) Then
                clonedEx.SetError(-365, "", True, "")
            End If
            Return True
        Catch ex As Exception
            validateAll = False
            clonedEx.CopyError(ex, True)
        Finally
            If clonedEx.HasError() Then clonedEx.WriteLogs(False)
            clonedEx = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns 0 or the code of the first failed check, in this order: customer id format, customer
    ''' present through ApiLookup, percentage, then main contact id format. Example: an undeleted
    ''' row with percentage 0 returns -282, while the same row with deleted set passes the
    ''' percentage check. The main contact is checked for format only.
    ''' </summary>
    Private Function validateMe(ByVal oApiEngSplitBillingRule As ApiEngSplitBillingRule) As Integer
        Dim clonedEx As ApiException = mCPEx.Clone()
        clonedEx.SetSource(New StackFrame)

        Try
            Dim oApiLookup As New ApiLookup
            oApiLookup.CPConnection = mCPCon
            With oApiEngSplitBillingRule
                If Not COMUtility.IsValidId(.Customer.Id, False) Then
                    Return -7 'C_GENERAL_INVALID_ID = &HFFFFFFF9
                End If

                If Not oApiLookup.validateIdExist(.Customer.Id, "Customer", "CustomerId", 9) Then
                    Return -281 'C_ENGSPLITRULE_CSTMR_FAIL = &HFFFFFEE7
                End If

                ' The percentage must lie in (0, 100]. Example: 100 passes, while 0 and 100.5
                ' fail.
                If Not oApiEngSplitBillingRule.Deleted AndAlso (.Percentage <= 0 Or .Percentage > 100) Then
                    Return -282 'C_ENGSPLITRULE_PERC_FAIL = &HFFFFFEE6
                End If

                If Not COMUtility.IsValidId(.MainContact.Id, False) Then

                    Return -283 'C_ENGSPLITRULE_MAINCNTCT_FAIL = &HFFFFFEE5
                End If

            End With
            Return 0
        Catch ex As Exception
            clonedEx.CopyError(ex, True)
        Finally
            If clonedEx.HasError() Then clonedEx.WriteLogs(False)
            clonedEx = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Builds one new instance per engsplitbillingrule element anywhere in the document. Each
    ''' element needs splitengagementid, customerid, maincontactid, percentage and deleted children,
    ''' because .Item returns Nothing for a missing child. Returns Nothing when the XML holds no
    ''' such element or cannot be loaded.
    ''' </summary>
    Private Function xmlToArray(ByVal sXmlEngSplitBillingRules As String) As ApiEngSplitBillingRule()
        Dim clonedEx As ApiException = mCPEx.Clone
        Dim frame As StackFrame = New StackFrame()
        clonedEx.SetSource(frame)
        frame = Nothing

        Dim retArrOApiEngSplitBillingRules As ApiEngSplitBillingRule() = Nothing
        Dim oApiEngSplitBillingRule As ApiEngSplitBillingRule
        Dim xmlDoc As New XmlDocument

        Try
            mCPEx.SetLogs(CPLogLevelType.Info, sXmlEngSplitBillingRules, "sXmlEngSplitBillingRules: ")

            xmlDoc.LoadXml(sXmlEngSplitBillingRules)

            If Not xmlDoc Is Nothing Then
                Dim xNodes As XmlNodeList

                xNodes = xmlDoc.SelectNodes("//engsplitbillingrule")
                If xNodes.Count > 0 Then
                    ReDim retArrOApiEngSplitBillingRules(xNodes.Count - 1)

                    For i As Integer = 0 To xNodes.Count - 1
                        ' Each new instance runs its own constructor, so Customer and MainContact
                        ' start as empty identities ready for their Id to be set.
                        oApiEngSplitBillingRule = New ApiEngSplitBillingRule
                        With CType(xNodes.Item(i), XmlElement)
                            oApiEngSplitBillingRule.SplitEngagementId = COMUtility.ValidatedId(.Item("splitengagementid").InnerText, False, False)
                            oApiEngSplitBillingRule.Customer.Id = .Item("customerid").InnerText
                            oApiEngSplitBillingRule.MainContact.Id = .Item("maincontactid").InnerText

                            ' Non-numeric or empty percentage text becomes 0, which validateMe
                            ' then rejects for undeleted rows.
                            If IsNumeric(.Item("percentage").InnerText.Trim) Then
                                oApiEngSplitBillingRule.Percentage = CType(.Item("percentage").InnerText, Decimal)
                            Else
                                oApiEngSplitBillingRule.Percentage = 0
                            End If

                            ' Only the numeric values 1 and 0 are converted; 1 gives True and 0
                            ' gives False. Blank text and other numbers such as 2 leave the rule
                            ' not deleted.
                            If Trim(.Item("deleted").InnerText).Length <> 0 AndAlso (CType(.Item("deleted").InnerText, Double) = 0 Or CType(.Item("deleted").InnerText, Double) = 1) Then
                                oApiEngSplitBillingRule.Deleted = CType(.Item("deleted").InnerText, Boolean)
                            Else
                                oApiEngSplitBillingRule.Deleted = False
                            End If
                        End With
                        retArrOApiEngSplitBillingRules(i) = oApiEngSplitBillingRule
                    Next

                Else
                    ' With no rule elements, the method returns Nothing, and Save treats that as
                    ' the -9 conversion failure.
                    clonedEx.SetError(-9, "There is no engsplitbillingrule node.", False, "")
                End If

            End If
        Catch ex As Exception
            clonedEx.CopyError(ex, False)
        Finally
            mCPEx.CopyError(clonedEx, False)
            clonedEx.WriteLogs(False)
            clonedEx = Nothing
            oApiEngSplitBillingRule = Nothing
        End Try
        Return retArrOApiEngSplitBillingRules
    End Function

    ''' <summary>
    ''' Applies the merged rules to the engagement's SplitBillingRule collection. A blank id adds a
    ''' new rule, and an id found in the collection is either removed or overwritten field by field.
    ''' An id not found in the collection is passed over without an error. Every rule it touches is
    ''' flagged ExternalClient.
    ''' </summary>
    Private Sub PopulateSplitBillingRules(ByRef oEngagement As CPEngagement)
        Dim frame As StackFrame = _
                New StackFrame()
        Dim clonedEx As ApiException = mCPEx.Clone()

        Try
            clonedEx.SetSource(frame)
            frame = Nothing

            If arrApiEngSplitBillingRulesForSave IsNot Nothing Then
                Dim oSplitbillingrule As CPSplitBillingRule
                For i As Integer = 0 To arrApiEngSplitBillingRulesForSave.Length - 1
                    If Trim(arrApiEngSplitBillingRulesForSave(i).SplitEngagementId).Length = 0 Then
                        ' New rules get a freshly generated Guid as their key.
                        oSplitbillingrule = oEngagement.SplitBillingRule.NewItem(Guid.NewGuid)
                        ' Customer and contact ids are copied only when present, so an empty id
                        ' leaves the business object's default in place.
                        If Not String.IsNullOrEmpty(arrApiEngSplitBillingRulesForSave(i).Customer.Id) Then
                            oSplitbillingrule.CustomerId = New CommonServices.BO.DataTypes.IdentityField(Of Guid)(New Guid(arrApiEngSplitBillingRulesForSave(i).Customer.Id))
                        End If

                        If Not String.IsNullOrEmpty(arrApiEngSplitBillingRulesForSave(i).MainContact.Id) Then
                            oSplitbillingrule.MainContactId = New CommonServices.BO.DataTypes.IdentityField(Of Guid)(New Guid(arrApiEngSplitBillingRulesForSave(i).MainContact.Id))
                        End If
                        If arrApiEngSplitBillingRulesForSave(i).Percentage <> Decimal.MinValue Then
                            oSplitbillingrule.Percentage = arrApiEngSplitBillingRulesForSave(i).Percentage
                        End If
                        oSplitbillingrule.ExternalClient = True
                    Else
                        ' Lookup needs a non-empty collection; an existing-rule row for an
                        ' engagement without rules changes nothing.
                        If Not oEngagement.SplitBillingRule Is Nothing AndAlso oEngagement.SplitBillingRule.Count > 0 Then
                            'All field are overridden reguardless of original value.
                            oSplitbillingrule = oEngagement.SplitBillingRule.FindItem(New System.Guid(COMUtility.ValidatedId(arrApiEngSplitBillingRulesForSave(i).SplitEngagementId, False, False)))

                            If Not oSplitbillingrule Is Nothing Then
                                If arrApiEngSplitBillingRulesForSave(i).Deleted Then
                                    ' Rules in a split billing override are not removed; a -878
                                    ' warning naming the customer is recorded instead, and the
                                    ' rule stays.
                                    If oSplitbillingrule.InSplitBillingOverride Then
                                        clonedEx.SetWarnings(-878, "Customer: " & oSplitbillingrule.CustomerId.Id.ToString & ", " & oSplitbillingrule.CustomerId.Name.ToString)
                                    Else
                                        oSplitbillingrule.ExternalClient = True
                                        oEngagement.SplitBillingRule.Remove(oSplitbillingrule)
                                    End If
                                Else
                                    If Not String.IsNullOrEmpty(arrApiEngSplitBillingRulesForSave(i).Customer.Id) Then
                                        oSplitbillingrule.CustomerId = New CommonServices.BO.DataTypes.IdentityField(Of Guid)(New Guid(arrApiEngSplitBillingRulesForSave(i).Customer.Id))
                                    End If

                                    If Not String.IsNullOrEmpty(arrApiEngSplitBillingRulesForSave(i).MainContact.Id) Then
                                        oSplitbillingrule.MainContactId = New CommonServices.BO.DataTypes.IdentityField(Of Guid)(New Guid(arrApiEngSplitBillingRulesForSave(i).MainContact.Id))
                                    End If

                                    If arrApiEngSplitBillingRulesForSave(i).Percentage <> Decimal.MinValue Then
                                        oSplitbillingrule.Percentage = arrApiEngSplitBillingRulesForSave(i).Percentage
                                    End If
                                    oSplitbillingrule.ExternalClient = True
                                End If
                            End If
                        End If
                    End If
                Next
            End If

        Catch ex As Exception
            clonedEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(clonedEx, False)
            clonedEx.WriteLogs(False)
            clonedEx = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Projects each pair of the engagement's split billing rule list into an anonymous record and
    ''' lets the Csla ObjectAdapter turn that list into a one-table DataSet. The alias Customer
    ''' gives the column that toXML reads for customername. An empty result still returns the
    ''' DataSet, with error -10 recorded.
    ''' </summary>
    Friend Function GetByEngagementId(ByVal sEngagementId As String) As System.Data.DataSet
        Dim clonedEx As ApiException = mCPEx.Clone
        clonedEx.SetSource(New StackFrame)

        Dim Table As New DataSet()
        Dim objAdapter As New Csla.Data.ObjectAdapter
        Dim parms As Object = Nothing

        GetByEngagementId = Nothing
        Try
            mCPEx.SetLogs(CPLogLevelType.Info, sEngagementId, "sEngagementId:")

            If Not COMUtility.IsValidId(sEngagementId, False) Then
                clonedEx.SetError(-7, "[sEngagementId]", True, "")
            End If

            InitializeGlobalContext()
            validateConnection()

            ' The selected member names become the DataTable column names, so renaming them here
            ' breaks the lookups in toXML.
            parms = (From item As Csla.NameValueListBase(Of Guid, Albezo.CommonServices.Shared.NameValueLists.EngagementSplitBillingRuleNameValueList.Result).NameValuePair _
        In Albezo.CommonServices.Shared.NameValueLists.EngagementSplitBillingRuleNameValueList.GetSplitBillingRulesList(New System.Guid(sEngagementId)) _
          Select item.Value.SplitEngagementId, item.Value.CustomerId, Customer = item.Value.CustomerName, AlterCustomer = item.Value.CustomerAltName, item.Value.MainContactId, item.Value.MainContactName, item.Value.MainEngagementId, item.Value.Percentage, item.Value.UseAddress).ToList

            objAdapter.Fill(Table, parms)

            If Table Is Nothing Then
                clonedEx.SetError(-9, "[GetByEngagementId]", False, "")
            ElseIf Table.Tables.Count > 0 And Table.Tables(0).Rows.Count < 1 Then
                clonedEx.SetError(-10, "[GetByEngagementId]", False, "")

            End If

            GetByEngagementId = Table
        Catch ex As Exception
            GetByEngagementId = Nothing
            clonedEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(clonedEx, False)
            clonedEx.WriteLogs(False)
            clonedEx = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Rebuilds caller-supplied rule elements (with action, splitengagementid, customer/id,
    ''' maincontact/id and percentage children) into root/engsplitbillingrule XML and stores it in
    ''' _sXmlEngSplitBillingRules rather than returning it. Every element must have an action child.
    ''' For update items without an id, MainEngagement.Id must already be set.
    ''' </summary>
    Friend Sub TransXMLForSave(newElementList As System.Collections.IEnumerable)
        Dim clonedEx As ApiException
        clonedEx = mCPEx.Clone()
        clonedEx.SetSource(New StackFrame())

        Dim itemActionValue As String = String.Empty
        Dim splitEngagementIdValue As String = String.Empty
        Dim customerIdValue As String = String.Empty
        Dim saveFlag As Boolean = False

        Try
            Dim xmlRoot As XElement = New XElement("root")
            Dim xmlElementTem As XElement
            Dim xmlSubElementTem As XElement

            For Each itemXElement As XElement In newElementList
                saveFlag = False
                splitEngagementIdValue = String.Empty
                ' An update without a splitengagementid is resolved through the main engagement
                ' and the item's customer. Example: if getSplitEngagementId finds exactly one rule
                ' for that pair, its id is used; if it finds none or several, the result is empty
                ' and the item is dropped.
                If itemXElement.Element("action").Value.Trim = "2" OrElse itemXElement.Element("action").Value.Trim.ToLower = "update" Then
                    If itemXElement.Element("splitengagementid") Is Nothing OrElse itemXElement.Element("splitengagementid").Value.Trim.Length = 0 Then
                        customerIdValue = String.Empty
                        If Not itemXElement.Element("customer") Is Nothing AndAlso Not itemXElement.Element("customer").Element("id") Is Nothing Then
                            customerIdValue = itemXElement.Element("customer").Element("id").Value
                        End If
                        If customerIdValue.Length > 0 Then
                            splitEngagementIdValue = getSplitEngagementId(Me.MainEngagement.Id, customerIdValue)
                        End If
                        If splitEngagementIdValue.Length > 0 Then
                            saveFlag = True
                        End If
                    Else
                        saveFlag = True
                    End If
                Else
                    ' Items with any action other than update are always kept, whatever their id.
                    saveFlag = True
                End If

                If saveFlag Then
                    xmlElementTem = New XElement("engsplitbillingrule")

                    xmlSubElementTem = New XElement("splitengagementid")
                    If splitEngagementIdValue.Length > 0 Then
                        xmlSubElementTem.Value = splitEngagementIdValue
                    Else
                        If Not itemXElement.Element("splitengagementid") Is Nothing Then
                            ' Create items lose any id they carry, so validateAll treats them as
                            ' additions.
                            If itemXElement.Element("action").Value.Trim = "1" OrElse itemXElement.Element("action").Value.Trim.ToLower = "create" Then
                                xmlSubElementTem.Value = String.Empty
                            Else
                                xmlSubElementTem.Value = itemXElement.Element("splitengagementid").Value
                            End If
                        Else
                            xmlSubElementTem.Value = String.Empty
                        End If
                    End If

                    xmlElementTem.Add(xmlSubElementTem)
                    xmlSubElementTem = Nothing

                    xmlSubElementTem = New XElement("customerid")
                    If Not itemXElement.Element("customer") Is Nothing AndAlso Not itemXElement.Element("customer").Element("id") Is Nothing Then
                        xmlSubElementTem.Value = itemXElement.Element("customer").Element("id").Value
                    Else
                        xmlSubElementTem.Value = String.Empty
                    End If

                    xmlElementTem.Add(xmlSubElementTem)
                    xmlSubElementTem = Nothing

                    ' The name elements stay empty because xmlToArray reads only the id children.
                    xmlSubElementTem = New XElement("customername")
                    xmlSubElementTem.Value = String.Empty
                    xmlElementTem.Add(xmlSubElementTem)
                    xmlSubElementTem = Nothing

                    xmlSubElementTem = New XElement("maincontactid")
                    If Not itemXElement.Element("maincontact") Is Nothing AndAlso Not itemXElement.Element("maincontact").Element("id") Is Nothing Then
                        xmlSubElementTem.Value = itemXElement.Element("maincontact").Element("id").Value
                    Else
                        xmlSubElementTem.Value = String.Empty
                    End If
                    xmlElementTem.Add(xmlSubElementTem)
                    xmlSubElementTem = Nothing

                    xmlSubElementTem = New XElement("maincontactname")
                    xmlSubElementTem.Value = String.Empty
                    xmlElementTem.Add(xmlSubElementTem)
                    xmlSubElementTem = Nothing

                    xmlSubElementTem = New XElement("percentage")
                    If Not itemXElement.Element("percentage") Is Nothing Then
                        xmlSubElementTem.Value = itemXElement.Element("percentage").Value
                    Else
                        xmlSubElementTem.Value = String.Empty
                    End If
                    xmlElementTem.Add(xmlSubElementTem)
                    xmlSubElementTem = Nothing

                    xmlSubElementTem = New XElement("deleted")
                    ' Every rebuilt item is written as not deleted, whatever its action.
                    xmlSubElementTem.Value = "0"
                    xmlElementTem.Add(xmlSubElementTem)
                    xmlSubElementTem = Nothing

                    xmlRoot.Add(xmlElementTem)
                End If
            Next
            _sXmlEngSplitBillingRules = xmlRoot.ToString

        Catch ex As Exception
            clonedEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(clonedEx, False)
            clonedEx.WriteLogs(False)
            clonedEx = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Loads one rule element into this object's properties and returns 0, or -9 for an invalid
    ''' split engagement id or an exception. The default bNotInitialize of True keeps existing
    ''' values, while False first resets them through initial().
    ''' </summary>
    Friend Function SetPropertiesByXML(ByVal sXML As String, Optional ByVal bNotInitialize As Boolean = True) As Integer
        Dim clonedEx As ApiException = mCPEx.Clone
        Dim frame As StackFrame = New StackFrame()
        Dim xmlDoc As XElement
        Dim sTmpValue As String = String.Empty
        Dim lError As Integer = -9
        Try
            clonedEx.SetSource(frame)
            frame = Nothing

            ' Strips a surrounding root wrapper so that XElement.Parse sees the single rule
            ' element as the document root. This happens only when "/root" appears after the first
            ' character.
            If sXML.LastIndexOf("/root") > 0 Then
                sXML = sXML.Replace("<root>", String.Empty)
                sXML = sXML.Replace("</root>", String.Empty)
            End If
            xmlDoc = XElement.Parse(COMUtility.CleanXMLString(sXML))

            If bNotInitialize = False Then
                initial()
            End If

            ' Without an action element, _Action keeps its previous value.
            If Not xmlDoc.Element("action") Is Nothing Then
                Dim sValue As String = String.Empty
                Dim bNumeric As Boolean = True
                sValue = xmlDoc.Element("action").Value
                If Not IsNumeric(sValue) Then
                    bNumeric = False
                End If
                _Action = ConvertAction(sValue, bNumeric)
            End If

            If Not xmlDoc.Element("splitengagementid") Is Nothing Then
                sTmpValue = xmlDoc.Element("splitengagementid").Value
                ' For update and delete, a blank id falls back to the id already on this object.
                ' Example: SplitEngagementId was set by GetById and the element's
                ' splitengagementid is empty, so the stored id is kept.
                If Trim(sTmpValue).Length = 0 Then
                    If _Action = Base.BusinessBase.CPObjectAction.Update OrElse _Action = Base.BusinessBase.CPObjectAction.Delete Then
                        If Not Me.SplitEngagementId Is Nothing Then sTmpValue = Me.SplitEngagementId
                    End If
                End If

                If sTmpValue.Length > 0 Then
                    If COMUtility.IsValidId(sTmpValue, False) Then
                        Me.SplitEngagementId = sTmpValue
                    Else
                        clonedEx.SetError(-9, "Invalid SplitBillingRuleId.", False, "")
                        Return -9
                    End If
                End If
            End If

            ' The XElement is re-read as an XmlNode because xmlNodeToEntity takes XmlDocument
            ' nodes.
            xmlNodeToEntity(New XmlDocument().ReadNode(xmlDoc.CreateReader), False)

            ' Puts the id back for update and delete if the element mapping left it blank.
            If _Action = Base.BusinessBase.CPObjectAction.Update OrElse _Action = Base.BusinessBase.CPObjectAction.Delete Then
                If Len(Me.SplitEngagementId) = 0 Then
                    Me.SplitEngagementId = sTmpValue
                End If
            End If
            Return 0
        Catch ex As Exception
            clonedEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(clonedEx, False)
            mCPEx.WriteLogs(False)
            clonedEx.Dispose()
            xmlDoc = Nothing

        End Try
        Return lError
    End Function

    ''' <summary>
    ''' Maps the action codes 1, 2, 3 and 9, or the lower-cased enum names, onto CPObjectAction.
    ''' Example: "UPDATE" becomes "update" and matches Update. Any other value records error -845.
    ''' </summary>
    Private Function ConvertAction(ByVal oSwitchSetting As Object, ByVal bisInputNumeric As Boolean) As Base.BusinessBase.CPObjectAction
        Dim frame As StackFrame = New StackFrame()
        Dim clonedEx As ApiException = mCPEx.Clone()
        clonedEx.SetSource(frame)
        frame = Nothing
        If bisInputNumeric Then
            Select Case CStr(oSwitchSetting)
                Case "1"
                    ConvertAction = Base.BusinessBase.CPObjectAction.Create
                Case "2"
                    ConvertAction = Base.BusinessBase.CPObjectAction.Update
                Case "3"
                    ConvertAction = Base.BusinessBase.CPObjectAction.Delete
                Case "9"
                    ConvertAction = Base.BusinessBase.CPObjectAction.GetData
                Case Else
                    clonedEx.SetError(-845, "[Engagement Split Billing Rules].", True, "")
            End Select
        Else
            Select Case oSwitchSetting.ToString.ToLower
                Case Base.BusinessBase.CPObjectAction.Create.ToString.ToLower
                    ConvertAction = Base.BusinessBase.CPObjectAction.Create
                Case Base.BusinessBase.CPObjectAction.Update.ToString.ToLower
                    ConvertAction = Base.BusinessBase.CPObjectAction.Update
                Case Base.BusinessBase.CPObjectAction.Delete.ToString.ToLower
                    ConvertAction = Base.BusinessBase.CPObjectAction.Delete
                Case Base.BusinessBase.CPObjectAction.GetData.ToString.ToLower
                    ConvertAction = Base.BusinessBase.CPObjectAction.GetData
                Case Else
                    clonedEx.SetError(-845, "[Engagement Split Billing Rules].", True, "")
            End Select
        End If

    End Function

    ''' <summary>
    ''' Looks up the id of the split billing rule that links a main engagement to a customer.
    ''' Returns that id, or an empty string when either input is empty, the command reports "-10"
    ''' (not found) or "-11" (more than one), returns anything else that is not a valid id, or
    ''' throws. Each of these cases records its own error code.
    ''' </summary>
    Public Function getSplitEngagementId(ByVal sEngagementId As String, ByVal sCustomerId As String) As String
        Dim frame As StackFrame = New StackFrame()
        Dim oApiCommand As Albezo.BusinessServices.Engagement.CheckCommand
        Dim clonedEx As ApiException = mCPEx.Clone()
        Dim sSplitEngagementId As String = String.Empty
        Try
            clonedEx.SetSource(frame)
            frame = Nothing

            clonedEx.SetLogs(CPLogLevelType.Info, sEngagementId, "sEngagementId: ")
            clonedEx.SetLogs(CPLogLevelType.Info, sCustomerId, "sCustomerId: ")

            ' Both inputs must be non-empty, because each is turned into a Guid below.
            If Len(sEngagementId) = 0 OrElse Len(sCustomerId) = 0 Then
                clonedEx.SetError(-7, "", False, "")
                Return sSplitEngagementId
            End If

            InitializeGlobalContext()
            validateConnection()

            sSplitEngagementId = Albezo.BusinessServices.Engagement.CheckCommand.GetSplitEngagementId(New Guid(sEngagementId), New Guid(sCustomerId)).ReturnString

            If Not COMUtility.IsValidId(sSplitEngagementId, False) Then
                Select Case sSplitEngagementId
                    Case "-10"
                        ' Not Found
                        sSplitEngagementId = ""
                        clonedEx.SetError(-10, "The engagement split billing rule cannot be found.", False, "")
                    Case "-11"
                        ' More than 1 record
                        sSplitEngagementId = ""
                        clonedEx.SetError(-11, "", False, "") ' C_GETID_MORE_THAN_ONE
                    Case Else
                        sSplitEngagementId = ""
                        clonedEx.SetError(-7, "", False, "")
                End Select
            End If

        Catch ex As Exception
            sSplitEngagementId = ""
            clonedEx.CopyError(ex, False)
        Finally
            mCPEx.CopyError(clonedEx, False)
            mCPEx.WriteLogs(False)
            clonedEx = Nothing
        End Try
        Return sSplitEngagementId
    End Function

    ''' <summary>
    ''' mCPEx must exist before initial runs, because initial calls mCPEx.SetSource.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        mCPEx = New ApiException
        initial()
    End Sub

    ''' <summary>
    ''' Loads one stored rule into this object's properties. Returns 0 when found, -10 when the list
    ''' is empty, -7 for an invalid id, and -9 if an exception ends the method first. A blank sId
    ''' leaves the current SplitEngagementId in place.
    ''' </summary>
    Public Overloads Function GetById(Optional ByVal sId As String = "") As Integer Implements Base.BusinessBase.IEngSplitBillingRuleBase.GetById
        Dim clonedEx As ApiException = mCPEx.Clone()
        clonedEx.SetSource(New StackFrame)

        GetById = -9
        Try

            mCPEx.SetLogs(CPLogLevelType.Info, sId, "sId:")

            If Trim(sId).Length > 0 Then
                SplitEngagementId = sId
            End If

            If Not COMUtility.IsValidId(SplitEngagementId, False) Then
                GetById = -7
                clonedEx.SetError(GetById, SplitEngagementId, True, "")
            End If

            InitializeGlobalContext()
            validateConnection()

            Dim parmsList As CommonServices.Shared.NameValueLists.EngagementSplitBillingRuleNameValueList = CommonServices.Shared.NameValueLists.EngagementSplitBillingRuleNameValueList.GetSplitBillingRuleById(New System.Guid(sId))
            ' Only the first entry of the returned list is used.
            If Not parmsList Is Nothing And parmsList.Count > 0 Then
                SplitEngagementId = COMUtility.ValidatedId(parmsList(0).Value.SplitEngagementId.ToString, True, False)

                Customer.Id = COMUtility.ValidatedId(parmsList(0).Value.CustomerId.ToString, True, False)
                Customer.Name = COMUtility.DBNull2Nothing(parmsList(0).Value.CustomerName.ToString)
                Customer.AlternateName = COMUtility.DBNull2Nothing(parmsList(0).Value.CustomerAltName.ToString)

                ' MainContact.Id and Percentage are assigned only when the stored value is
                ' present, so they keep their initialised values otherwise.
                If COMUtility.DBNull2Nothing(parmsList(0).Value.MainContactId) IsNot Nothing Then
                    MainContact.Id = COMUtility.ValidatedId(parmsList(0).Value.MainContactId.ToString, False, False)
                End If
                MainContact.Name = COMUtility.DBNull2Nothing(parmsList(0).Value.MainContactName.ToString)
                MainEngagement = New Albezo.CommonServices.DataTypes.Identity(parmsList(0).Value.MainEngagementId.ToString, parmsList(0).Value.MainEngagementName, parmsList(0).Value.MainEngagementAltName)

                If COMUtility.DBNull2Nothing(parmsList(0).Value.Percentage) IsNot Nothing Then
                    Percentage = parmsList(0).Value.Percentage
                End If

                ' A loaded rule is always a live rule.
                Deleted = False


                If COMUtility.DBNull2Nothing(parmsList(0).Value.CreatedBy) IsNot Nothing Then
                    CreatedBy = New Albezo.CommonServices.DataTypes.Signature(COMUtility.ValidatedId(parmsList(0).Value.CreatedBy.ToString, True, False), parmsList(0).Value.CreatedByName, parmsList(0).Value.CreatedByAltName, COMUtility.DBNull2Nothing(parmsList(0).Value.CreatedOn.Date))
                End If

                If COMUtility.DBNull2Nothing(parmsList(0).Value.UpdatedBy) IsNot Nothing Then
                    UpdatedBy = New Albezo.CommonServices.DataTypes.Signature(COMUtility.ValidatedId(parmsList(0).Value.UpdatedBy.ToString, True, False), parmsList(0).Value.UpdatedByName, parmsList(0).Value.UpdatedByAltName, COMUtility.DBNull2Nothing(parmsList(0).Value.UpdatedOn.Date))
                End If

                GetById = 0
            Else
                GetById = -10
                clonedEx.SetError(-10, "No data found.", False, "")
            End If
        Catch ex As Exception
            clonedEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(clonedEx, False)
            clonedEx.WriteLogs(False)
            clonedEx = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the engagement's stored rules as XML through toXML, or an empty string on failure or
    ''' when there are none. Save parses this result as the stored rules it merges against.
    ''' </summary>
    Public Function GetByMainEngagementId(ByVal sEngagementId As String) As String Implements Base.BusinessBase.IEngSplitBillingRuleBase.GetByMainEngagementId
        Dim clonedEx As ApiException = mCPEx.Clone()
        clonedEx.SetSource(New StackFrame)

        Dim dsEngagement As New DataSet()
        Try
            mCPEx.SetLogs(CPLogLevelType.Info, sEngagementId, "sEngagementId:")

            If Not COMUtility.IsValidId(sEngagementId, False) Then
                clonedEx.SetError(-7, "[sEngagementId]", True, "")
            End If

            validateConnection()

            dsEngagement = GetByEngagementId(sEngagementId)

            If dsEngagement Is Nothing Then
                GetByMainEngagementId = ""
                clonedEx.SetError(-9, "[GetByMainEngagementId]", False, "")
            ElseIf dsEngagement.Tables.Count < 1 Or dsEngagement.Tables(0).Rows.Count < 1 Then
                GetByMainEngagementId = ""
                clonedEx.SetError(-10, "[GetByMainEngagementId]", False, "")
            Else
                GetByMainEngagementId = toXML(dsEngagement)
            End If
        Catch ex As Exception
            GetByMainEngagementId = ""
            clonedEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(clonedEx, False)
            clonedEx.WriteLogs(False)
            clonedEx = Nothing
            dsEngagement = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the empty template so callers can see the element names that Save and xmlToArray
    ''' expect.
    ''' </summary>
    Public Overloads Function GetXMLStructure() As String Implements Base.BusinessBase.IEngSplitBillingRuleBase.GetXMLStructure
        Me._mAction = Base.BusinessBase.CPObjectAction.GetStruct
        Return _SplitBillingRuleXMLTemplate
    End Function

    ''' <summary>
    ''' Saves the full set of rules from sXmlEngSplitBillingRules onto the main engagement. In
    ''' order, it checks the inputs, locks the engagement, loads it and checks that it is a main
    ''' engagement with split billing on and no pending credit note. It then parses the request and
    ''' the stored rules, validates and merges them, applies them and saves. The lock is released in
    ''' Finally. Returns 0 only after a successful business object save; otherwise it returns the
    ''' last error code assigned, starting from -1.
    ''' </summary>
    Public Overloads Function Save(ByVal sMainEngagementId As String, ByVal sXmlEngSplitBillingRules As String) As Integer Implements Base.BusinessBase.IEngSplitBillingRuleBase.Save
        Dim clonedEx As ApiException = mCPEx.Clone()
        clonedEx.SetSource(New StackFrame)

        Dim arrOApiEngSplitBillingRules As ApiEngSplitBillingRule()
        Dim arrOriginalApiEngSplitBillingRules As ApiEngSplitBillingRule()
        Dim lError As Integer = -1
        Dim oMainEngagement As CPEngagement = Nothing
        Dim sLockStatus As String = String.Empty
        Dim oApiEngagement As ApiEngagement = Nothing

        Try
            clonedEx.SetLogs(CPLogLevelType.Info, sMainEngagementId, "sMainEngagementId:")
            clonedEx.SetLogs(CPLogLevelType.Info, sXmlEngSplitBillingRules, "sXmlEngSplitBillingRules:")

            If Not COMUtility.IsValidId(sMainEngagementId, False) Then
                lError = -7
                clonedEx.SetError(-7, "[sMainEngagementId]", True, "")
            End If

            If Trim(sXmlEngSplitBillingRules).Length = 0 Then
                lError = -7
                clonedEx.SetError(-7, "[sXmlEngSplitBillingRules]", True, "")
            End If

            InitializeGlobalContext()
            validateConnection()
            oApiEngagement = New ApiEngagement
            oApiEngagement.CPConnection = mCPCon
            ' An empty lock status, or one equal to the current login name, lets the save
            ' continue; any other name gets error -832.
            sLockStatus = oApiEngagement.LockEngagement(sMainEngagementId, True)

            If Trim(sLockStatus).Length > 0 Then
                If sLockStatus <> mCPCon.LoginUser.Name Then
                    lError = -832
                    clonedEx.SetError(lError, "[" & sLockStatus & "]", True, "")
                End If
            End If

            Try
                oMainEngagement = CPEngagement.GetEngagement(New Guid(sMainEngagementId), True)
                ' Fills three unset engagement values with defaults (100, 0 and 0) before the
                ' metadata check and save run.
                If oMainEngagement.Rraf Is Nothing Then oMainEngagement.Rraf = 100
                If oMainEngagement.Lm Is Nothing Then oMainEngagement.Lm = 0
                If oMainEngagement.TotRev Is Nothing Then oMainEngagement.TotRev = 0

                ' An engagement that itself has a main engagement is rejected, as the error text
                ' says, because rules are saved only on the main engagement.
                If COMUtility.ValidatedId(oMainEngagement.MainEngagementId.ToString, True, False) <> "{00000000-0000-0000-0000-000000000000}" Then
                    lError = -7
                    clonedEx.SetError(-7, "The sMainEngagementId is a split engagement.", True, "")
                End If

                If Not oMainEngagement.SplitBilling Then
                    clonedEx.SetError(-827, "", True, "") ' Split billing option is off.
                End If
                _MainEngagementCustomerId = COMUtility.ValidatedId(oMainEngagement.CustomerId.ToString, False, False)
                _MainEngagemenContactId = COMUtility.ValidatedId(oMainEngagement.MainContact.Id.ToString, False, False)

            Catch ex As Csla.DataPortalException When TypeOf ex.BusinessException Is Albezo.CommonServices.BO.RecordNotFoundException
                lError = -10
                clonedEx.SetError(lError, "The Engagement does not exist.", False, "")
            End Try

            If Albezo.BusinessServices.Engagement.CheckCommand.HasNonCommittedCreditNote(New System.Guid(sMainEngagementId)).Found Then
                clonedEx.SetError(-828, "", True, "")   ' This engagement cannot be saved because split billing has a credit note awaiting expense transfer.
            End If

            arrOApiEngSplitBillingRules = xmlToArray(sXmlEngSplitBillingRules)

            If arrOApiEngSplitBillingRules Is Nothing Then
                lError = -9
                clonedEx.SetError(-9, "Failed to convert xml to array.", True, "")
            End If

            ' Stored rules are read back in the same XML shape as the request, so both sides go
            ' through the same parser before matching.
            arrOriginalApiEngSplitBillingRules = xmlToArray(GetByMainEngagementId(sMainEngagementId))

            ' validateAll also builds arrApiEngSplitBillingRulesForSave, so it must run before
            ' PopulateSplitBillingRules.
            If Not validateAll(arrOApiEngSplitBillingRules, arrOriginalApiEngSplitBillingRules) Then
                lError = -14
                clonedEx.SetError(-14, "Validation failed.", True, "")
            End If

            ' The external-client flag and the full metadata check are set before the rules are
            ' changed, so they apply to the save below.
            oMainEngagement.ExternalClient = True
            oMainEngagement.SetMetaDataCheck(Albezo.CommonServices.BO.CPMetadataCheck.CheckAll)
            PopulateSplitBillingRules(oMainEngagement)

            If oMainEngagement.IsSavable Then
                Try
                    oMainEngagement.Save()
                    lError = 0
                    mCPEx.SetLogs(CPLogLevelType.ExtendedInfo, "Successfully update engagement split billing rules.", "")
                Catch ex As Exception
                    clonedEx.CopyError(ex, True)
                End Try
            Else
                ' When the engagement cannot be saved, every broken rule name and description is
                ' gathered, one per line, into the -1 error text.
                lError = -1
                Dim brokenRules As New Text.StringBuilder
                For Each brokenRule As Csla.Rules.BrokenRule In oMainEngagement.GetAllBrokenRules()
                    brokenRules.AppendFormat("RuleName: {0} Description: {1}", brokenRule.RuleName, brokenRule.Description)
                    brokenRules.AppendLine()
                Next
                clonedEx.SetError(lError, brokenRules.ToString, False, "")
            End If

        Catch ex As Exception
            clonedEx.CopyError(ex, True)
        Finally
            ' Runs whenever ApiEngagement was created, so the lock taken above is released even
            ' after validation or save errors.
            If Not oApiEngagement Is Nothing Then
                sLockStatus = oApiEngagement.LockEngagement(sMainEngagementId, False)
                oApiEngagement = Nothing
            End If
            mCPEx.CopyError(clonedEx, False)
            clonedEx.WriteLogs(False)
            clonedEx = Nothing
        End Try
        Return lError
    End Function


    ''' <summary>
    ''' Restores non-Nothing defaults for the signatures and the split engagement id after
    ''' deserialization, since other methods read them without checking for Nothing.
    ''' </summary>
    <System.Runtime.Serialization.OnDeserialized()> _
    Private Sub OnDeserialized(ByVal context As StreamingContext)
        With Me
            If .CreatedBy Is Nothing Then .CreatedBy = New Albezo.CommonServices.DataTypes.Signature()
            If .UpdatedBy Is Nothing Then .UpdatedBy = New Albezo.CommonServices.DataTypes.Signature()
            If .SplitEngagementId Is Nothing Then .SplitEngagementId = String.Empty
        End With
    End Sub
End Class
