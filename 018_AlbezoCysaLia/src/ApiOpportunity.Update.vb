' Updates, deletes, checks and lists opportunities, and reports every outcome as an integer code
' plus errors collected on a cloned ApiException. Update loads the stored opportunity and
' validates the caller's values against it, including fixed fees, expenses, products and services.
' It then copies the values onto the business entity, saves it, saves UDFs and runs workflow.
' UpdateByXML resolves the target id from its argument, the XML or a name and UDF lookup, loads
' that record and overlays the XML on it before calling Update. Each method copies its local
' errors back into mCPEx in Finally, so callers read failure details there.
Imports Albezo.Base.BusinessBase
Imports Albezo.BusinessServices

Partial Public Class ApiOpportunity
    Inherits APIEntityBase
    Implements Base.BusinessBase.IOpportunityBase




    ''' <summary>
    ''' Update the opportunity object
    ''' Call SetProperites to populate the data properties first
    ''' </summary>
    Public Overrides Function Update() As Integer
        ' Hold the stored child row matched to each incoming row with the Save action; each is
        ' reset to Nothing before its lookup so a miss is never masked by the previous item's
        ' match.
        Dim dt As ApiOppProduct
        Dim ds As ApiOppFixedFee
        Dim oExp As ApiOppExpense
        Dim id As ApiOppService
        Dim oOpportunity As ApiOpportunity

        'Begin track
        'These ids are used to search the collections when we compare the existing object with the object that user want to save
        Dim sFixedFeeId As String = String.Empty
        Dim sProductId As String = String.Empty
        Dim sExpenseId As String = String.Empty
        Dim sServiceId As String = String.Empty

        Dim iRet As Integer
        Dim iTempRet As Integer
        ' Errors are collected on a clone and copied back into mCPEx only in Finally, so a partly
        ' failed update leaves one combined error state.
        Dim oCPE As ApiException = mCPEx.Clone
        Dim sNotesStatus As String = String.Empty
        Dim sNotesOutcome As String = String.Empty

#Region "Sets global error handling stuff and local error handling stuff"

        oCPE.SetSource(New StackFrame)
        oCPE.SetLogs(Albezo.Base.UIBase.CPLogLevelType.INFOLog, Me.OpportunityId, "OpportunityId:")
        ' Both action fields are set to Save so later validation and workflow code see the same
        ' action.
        _Action = Albezo.Base.BusinessBase.CPObjectAction.Save

        Me.mAction = Albezo.Base.BusinessBase.CPObjectAction.Save

#End Region
        Try
            ' Starts as failure; the Finally block decides the real return from iTempRet and any
            ' recorded error.
            iRet = -1

            If Not COMUtility.IsValidId(Me.OpportunityId, False) Then
                oCPE.SetError(-7, "[OpportunityId]", True, "")
            End If

            ' The global context is initialised before the connection is checked and before any
            ' entity is loaded.
            InitializeGlobalContext()

            If validateConnection() = False Then
                iTempRet = CPERR_CONNECTION_NOT_VALID
                oCPE.SetError(iTempRet, "", True, "")
            End If

            COMUtility.IsValidId(Me.OpportunityId, False)
            ' The record must exist and not be soft-deleted, as Exists checks; otherwise error -10
            ' is recorded.
            If Not Me.Exists(Me.OpportunityId) Then
                oCPE.SetError(-10, "Opportunity does not exist, Update failed", True, "")
            End If

            'get the existing opportunity
            oOpportunity = New ApiOpportunity
            ' A second, freshly loaded instance serves as the stored baseline that the caller's
            ' values and child rows are compared with.
            oOpportunity.CPConnection = mCPCon
            iTempRet = oOpportunity.GetById(Me.OpportunityId)
            If iTempRet <> 0 Then
                oCPE.SetError(iTempRet, "Retrieve existing object failed.", True, "")
            End If


            ' ValidateMe receives the stored copy so the rules can compare new values with old
            ' ones.
            If Not ValidateMe(oOpportunity) Then
                oCPE.SetError(-14, "Validation failed. Check logs for details", True, "")
            End If

            ' A missing billing office or currency falls back to the stored value, so the service
            ' check below and AssignValues do not see a blank where the caller sent nothing.
            If Not COMUtility.IsValidId(Me.BillingOffice.Id, False) Then
                Me.BillingOffice.Id = oOpportunity.BillingOffice.Id
            End If

            If Me.OpportunityCurrency.Id.Length = 0 Then
                Me.OpportunityCurrency.Id = oOpportunity.OpportunityCurrency.Id.ToString
            End If

            ' Fixed fees are validated only for billing types F, MH and MD; the same three codes
            ' gate PopulateFixedFees further down.
            If Me.BillingType.Id = "F" Or Me.BillingType.Id = "MH" Or Me.BillingType.Id = "MD" Then
                'Validate Opportunity fixed fee
                If Me.OppFixedFees.Count > 0 Then
                    For Each item In Me.OppFixedFees
                        ' A Save item edits an existing fee and must match a stored fee by id,
                        ' otherwise -935 is recorded; any other action is validated with no stored
                        ' counterpart.
                        If item.Action = Albezo.Base.BusinessBase.CPObjectAction.Save Then
                            ds = Nothing
                            sFixedFeeId = item.OpportunityFixedFeeId.ToLower
                            ds = oOpportunity.OppFixedFees.Find(Function(oFee) oFee.OpportunityFixedFeeId.ToLower = sFixedFeeId)
                            If ds Is Nothing Then oCPE.SetError(-935, "", True, "")
                            If Not ValidateOppFixedFee(item, ds) Then oCPE.SetError(-940, "", True, "")
                        Else

                            If Not ValidateOppFixedFee(item, Nothing) Then oCPE.SetError(-940, "", True, "")
                        End If
                    Next
                End If
            End If
            'Validate Opportunity Expense
            If Me.OppExpenses.Count > 0 Then
                For Each item In OppExpenses
                    ' Same pattern as fixed fees: edited expenses need a stored match (-944), and
                    ' every expense goes through ValidateOppExpense (-945).
                    If item.Action = Albezo.Base.BusinessBase.CPObjectAction.Save Then
                        oExp = Nothing
                        sExpenseId = item.OpportunityExpenseId.ToLower
                        oExp = oOpportunity.OppExpenses.Find(Function(oExpense) oExpense.OpportunityExpenseId.ToLower = sExpenseId)
                        If oExp Is Nothing Then
                            oCPE.SetError(-944, "Retrieve existing opportunity expense failed.", True, "")
                        End If
                        If Not ValidateOppExpense(item, oExp) Then oCPE.SetError(-945, "", True, "")
                    Else

                        If Not ValidateOppExpense(item, Nothing) Then oCPE.SetError(-945, "", True, "")

                    End If
                Next
            End If

            'Validate Opportunity Product
            If Me.OppProducts.Count > 0 Then
                For Each item In OppProducts
                    ' Products are matched on OpportunityDetailId; a missing stored row records
                    ' -981 and a validation failure records -934.
                    If item.Action = Albezo.Base.BusinessBase.CPObjectAction.Save Then
                        dt = Nothing
                        sProductId = item.OpportunityDetailId.ToLower
                        dt = oOpportunity.OppProducts.Find(Function(oProduct) oProduct.OpportunityDetailId.ToLower = sProductId)
                        If dt Is Nothing Then oCPE.SetError(-981, "", True, "")
                        If Not ValidateOppProduct(item, dt) Then oCPE.SetError(-934, "", True, "")
                    Else

                        If Not ValidateOppProduct(item, Nothing) Then oCPE.SetError(-934, "", True, "")
                    End If
                Next
            End If

            'Validate Opportunity Service
            If Me.OppServices.Count > 0 Then
                ' Services require a valid billing office, which may have come from the stored
                ' copy above; otherwise -991 is recorded.
                If Not COMUtility.IsValidId(Me.BillingOffice.Id, False) Then
                    oCPE.SetError(-991, "[Opportunity Services]", True, "")
                End If

                For Each item In Me.OppServices
                    ' Services are matched on ServiceId; a missing stored row records -989 and a
                    ' validation failure records -988.
                    If item.Action = Albezo.Base.BusinessBase.CPObjectAction.Save Then
                        id = Nothing
                        sServiceId = item.ServiceId.ToLower
                        id = oOpportunity.OppServices.Find(Function(oService) oService.ServiceId.ToLower = sServiceId)
                        If id Is Nothing Then oCPE.SetError(-989, String.Empty, True, "")
                        If Not ValidateOppService(item, id) Then oCPE.SetError(-988, String.Empty, True, "")
                    Else

                        If Not ValidateOppService(item, Nothing) Then oCPE.SetError(-988, "", True, "")
                    End If
                Next
            End If

            'check the opportunity lock
            If IsLocked(Me.OpportunityId) Then
                oCPE.SetError(-994, String.Format("The opportunity {0} is locked by {1}, update failed.", Me.Name, _resourceName), False, "")
                iTempRet = -994
                Exit Try
            End If


            ' The business entity is loaded fresh, and AssignValues copies this object's values
            ' onto it, so only the entity is saved.
            _oOpportunityCSLA = BusinessServices.Opportunity.OpportunityEntity.GetOpportunity(New Guid(Me.OpportunityId), True, True, False, True)
            AssignValues(_oOpportunityCSLA)

            Dim oldBillingOfficeID As String
            Dim newBillingOfficeID As String

            ' A blank stored fiscal-period billing office becomes an empty string, while a blank
            ' new one becomes _NULLGUID. The two sides are therefore normalised differently before
            ' comparison.
            If oOpportunity.FPBillingOffice.Id.Length > 0 Then
                oldBillingOfficeID = oOpportunity.FPBillingOffice.Id
            Else
                oldBillingOfficeID = String.Empty
            End If

            If Me.FPBillingOffice.Id.Length > 0 Then
                newBillingOfficeID = Me.FPBillingOffice.Id
            Else
                newBillingOfficeID = _NULLGUID
            End If

            '' If same, then repopulate same billing office period in tmp table (since it is likely start date/end date has changed); otherwise update the billing office period in tmp table with new billing office
            Dim billingOfficeChanged As Boolean = False

            ' The comparison ignores case. When the office is the same, the temporary fiscal
            ' periods are rebuilt for it, since dates may have moved; otherwise the temporary rows
            ' are switched to the new office.
            If oldBillingOfficeID.Equals(newBillingOfficeID, StringComparison.InvariantCultureIgnoreCase) Then
                BusinessServices.Opportunity.OpportunityCommand.PopulateOpportunityTmpFiscalPeriods(COMUtility.GetGUID(Me.OpportunityId), New Guid(oldBillingOfficeID), COMUtility.GetGUID(Me.mCPCon.LoginUser.UserId), True)
            Else
                ''UpdateOpportunityTmpFiscalPeriods: change the billing office in temp table to the new one.
                BusinessServices.Opportunity.OpportunityCommand.UpdateOpportunityTmpFiscalPeriods(COMUtility.GetGUID(Me.OpportunityId), New Guid(newBillingOfficeID), COMUtility.GetGUID(Me.mCPCon.LoginUser.UserId))

                ' billingOfficeChanged is passed to every Populate call below, so child rows can
                ' react to the office switch.
                If newBillingOfficeID.Length > 0 Then
                    billingOfficeChanged = True
                End If
            End If


            ' If the caller sent no billing type, the entity's current one decides whether fixed
            ' fees are populated.
            Dim billingTypeId As String = Me.BillingType.Id
            If billingTypeId.Length = 0 Then
                billingTypeId = _oOpportunityCSLA.BillingType.Id.ToString
            End If

            If billingTypeId = "F" Or billingTypeId = "MH" Or billingTypeId = "MD" Then
                ' Child collections are pushed into the entity only after the fiscal periods are
                ' prepared, and before the entity is saved.
                PopulateFixedFees(_oOpportunityCSLA, billingOfficeChanged)
            End If

            'update the opportunity products
            PopulateProducts(_oOpportunityCSLA, billingOfficeChanged)

            'update the opportunity expenses
            PopulateExpenses(_oOpportunityCSLA, billingOfficeChanged)

            PopulateServices(_oOpportunityCSLA, billingOfficeChanged)

            ' Status and revised-close notes compare the entity, now holding the new values, with
            ' the stored baseline.
            If _oOpportunityCSLA.Status.Id <> New Guid(oOpportunity.Status.Id) Then
                sNotesStatus = "Status changed through API to: " & Me.GetStatusDesc
            End If

            If _oOpportunityCSLA.RevisedClose <> New Csla.SmartDate(oOpportunity.RevisedClose) Then
                If Not _oOpportunityCSLA.RevisedClose.IsEmpty Then
                    sNotesStatus = "Revised close: " & _oOpportunityCSLA.RevisedClose.ToString
                End If
            End If

            Dim iExistOutcome As Short = 0, iOutcome As Short = 0
            ' Outcomes are coded 1 Won, 2 Lost, 3 No decision, 4 Other and 0 none; iOutcome holds
            ' the stored copy's outcome.
            If oOpportunity.OutcomeWon Then
                iOutcome = 1
            ElseIf oOpportunity.OutcomeLost Then
                iOutcome = 2
            ElseIf oOpportunity.OutcomeNoDecision Then
                iOutcome = 3
            ElseIf oOpportunity.OutcomeOther Then
                iOutcome = 4
            End If

            Dim sExistOutcomeDesc As String = String.Empty
            ' iExistOutcome holds the outcome on the entity after AssignValues, so it reflects the
            ' values being saved.
            If _oOpportunityCSLA.OutcomeWon Then
                iExistOutcome = 1
                sExistOutcomeDesc = "Won"
            ElseIf _oOpportunityCSLA.OutcomeLost Then
                iExistOutcome = 2
                sExistOutcomeDesc = "Lost"
            ElseIf _oOpportunityCSLA.OutcomeNoDecision Then
                iExistOutcome = 3
                sExistOutcomeDesc = "No decision"
            ElseIf _oOpportunityCSLA.OutcomeOther Then
                iExistOutcome = 4
                sExistOutcomeDesc = "Other"
            End If

            ' A note is built only when the outcome changed to a set value. For example, stored 1
            ' (Won) and new 2 (Lost) yields "Lost" with the actual close date; a change to 0
            ' builds nothing.
            If iOutcome <> iExistOutcome AndAlso iExistOutcome > 0 Then
                sNotesOutcome = "Opportunity closed - Outcome:|2|| " & sExistOutcomeDesc & "|1||Date:|2|| " & _oOpportunityCSLA.ActualClose.ToString
                If _oOpportunityCSLA.OutcomeDescription.Length > 0 Then
                    sNotesOutcome &= "Outcome details: " & _oOpportunityCSLA.OutcomeDescription
                End If
            End If

            ' With no outcome set, ActualClose is cleared on this object.
            If iExistOutcome = 0 Then
                Me.ActualClose = String.Empty
            End If

            ' The entity is saved only when something changed. If nothing changed, iTempRet still
            ' holds the 0 from GetById, so UDF saving and workflow still run.
            If _oOpportunityCSLA.IsDirty Then

                'if savable
                If _oOpportunityCSLA.IsSavable Then
                    Try
                        'save it
                        _oOpportunityCSLA.Save()
                        iTempRet = 0
                    Catch ex As Exception
                        ' A failed save keeps iTempRet at its earlier value; the copied error's
                        ' Number replaces it in Finally.
                        iRet = iTempRet
                        oCPE.CopyError(ex, True)
                    End Try
                Else
                    ' When the entity is not savable, every broken rule is listed with its name
                    ' and description, one per line, as the error text of code -1.
                    iTempRet = -1
                    Dim brokenRules As String
                    Dim sBuilder As New System.Text.StringBuilder

                    For Each rule In _oOpportunityCSLA.GetAllBrokenRules
                        sBuilder.AppendFormat("RuleName: {0} Description: {1}", rule.RuleName, rule.Description)
                        sBuilder.AppendLine()
                    Next
                    brokenRules = sBuilder.ToString

                    oCPE.SetError(-1, brokenRules, False, "")
                End If
            End If


            ' UDFs are saved only after the entity save succeeded or no save was needed.
            If iTempRet = 0 Then

                iRet = Me.interSaveUDF("", False)

                If iRet = 0 Then
                    oCPE.SetLogs(Albezo.Base.UIBase.CPLogLevelType.TraceLog, Me.OpportunityId, "Update Opportunity for Opportunity [" & Me.Name & "] successfully, OpportunityId:")
                Else
                    ' A UDF failure is reported while the entity stays saved, and the log says so.
                    iTempRet = iRet
                    oCPE.SetError(iTempRet, "Save UDF failed.", False, "")
                    oCPE.SetLogs(Albezo.Base.UIBase.CPLogLevelType.ErrorLog, "Opportunity for Opportunity [" & Me.Name & "] has been updated, but save UDF failed.", "")
                End If
            End If

            If Not Me.ByPassWorkflow Then   'CP-9158

                'CP-4342
                If _origStatus <> Me.Status.Id Then
                    Me.Status.Id = _origStatus
                End If

                iTempRet = ValidateWorkFlow(Albezo.Base.BusinessBase.CPObjectAction.Save)
                If iTempRet = 0 Then
                    oCPE.SetLogs(Albezo.Base.UIBase.CPLogLevelType.WorkflowLog, "Saved workflow for opportunity: " & Me.Name, "")
                Else
                    ' Any workflow failure is reported as -902 regardless of the code
                    ' ValidateWorkFlow returned.
                    iTempRet = -902
                    oCPE.SetError(iTempRet, "Opportunity name: " & Me.Name, False, "")

                End If
            End If
            iRet = 0

        Catch ex As Exception
            iRet = -1

            If mCPEx.HasError Then
                oCPE.CopyError(mCPEx, True)
            Else
                oCPE.CopyError(ex, True)
            End If

        Finally

            ' The final result is iTempRet, replaced by the recorded error number whenever any
            ' error was set, so 0 means every step passed.
            If oCPE.HasError Then
                iTempRet = oCPE.Number
            End If
            iRet = iTempRet
            ' Errors are handed back to the instance-level mCPEx so callers can inspect them after
            ' the method returns.
            mCPEx.CopyError(oCPE, False)
            oCPE.WriteLogs(False)
            oCPE = Nothing

            _oOpportunityCSLA = Nothing
            oOpportunity = Nothing
            ds = Nothing
            dt = Nothing

        End Try

        Return iRet

    End Function
#Region "Update ByXML"
    ''' <summary>
    ''' Updates an opportunity from XML: the id comes from sOpportunityId, the XML's opportunityid
    ''' node, the current OpportunityId, or a name and UDF lookup, in that order.
    ''' </summary>
    Public Function UpdateByXML(ByVal sXML As String, Optional ByVal sOpportunityId As String = "") As Integer
        Dim oSF As New System.Diagnostics.StackFrame
        Dim oDom As New System.Xml.XmlDocument
        Dim oCPE As ApiException = mCPEx.Clone
        Dim oApiOpportunity As New ApiOpportunity
        Dim sUUDF As String = String.Empty
        Dim iRet As Integer = -9
        Dim sName As String = String.Empty

        Try
            'track
            oCPE.SetSource(oSF)
            oSF = Nothing
            _Action = Albezo.Base.BusinessBase.CPObjectAction.Save
            oCPE.SetLogs(Albezo.Base.UIBase.CPLogLevelType.InfoLog, sXML, "sXML:")
            oCPE.SetLogs(Albezo.Base.UIBase.CPLogLevelType.InfoLog, sOpportunityId, "sOpportunityId:")

            oCPE.SetLogs(Albezo.Base.UIBase.CPLogLevelType.WorkflowLog, "Begin ApiOpportunity.UpdateByXML", "UpdateByXML")
            ' With no resolver, LoadXml does not fetch external DTDs or entities.
            oDom.XmlResolver = Nothing
            oDom.LoadXml(COMUtility.CleanXMLString(sXML))

            'check identifiers
            If sOpportunityId = String.Empty Then
                ' Update the id from XML to the current object
                If oDom.SelectSingleNode("//opportunityid") IsNot Nothing Then sUUDF = oDom.SelectSingleNode("//opportunityid").InnerXml
            Else
                sUUDF = sOpportunityId
            End If

            ' Falls back to the current object's OpportunityId when neither the argument nor the
            ' XML supplied one; a non-zero Length counts as True here.
            If sUUDF.Length = 0 AndAlso OpportunityId IsNot Nothing AndAlso OpportunityId.Length Then
                sUUDF = OpportunityId
            End If

            If sUUDF.Length > 0 Then
                If Not COMUtility.IsValidId(sUUDF, True) Then  'CP-3309
                    iRet = -7
                    oCPE.SetError(iRet, "The opportunity id is missing or not correct", True, "")
                End If
                ' The resolved id is written into the XML, or appended under the opportunity node
                ' if absent, so SetPropertiesByXML applies the same id.
                If oDom.SelectSingleNode("//opportunityid") Is Nothing Then
                    ''insert opportunityid element and set the value
                    Dim oNOpp As System.Xml.XmlNode
                    Dim oNId As System.Xml.XmlNode

                    oNOpp = oDom.SelectSingleNode("//opportunity")

                    oNId = oDom.CreateElement("opportunityid")
                    oNId.InnerText = sUUDF
                    oNOpp.AppendChild(oNId)
                Else
                    oDom.SelectSingleNode("//opportunityid").InnerText = sUUDF
                End If
            Else
                Dim sEntityName As String = String.Empty
                ' Without an id, an entity name from the additionalinfo section names a UDF field
                ' used for lookup.
                If oDom.SelectSingleNode("//additionalinfo/pkfields/entity") IsNot Nothing Then
                    sEntityName = oDom.SelectSingleNode("//additionalinfo/pkfields/entity").InnerText
                End If
                Dim sXMLUDFValue As String = String.Empty
                If Len(sEntityName) > 0 Then
                    sEntityName = sEntityName.ToLower
                    ' The entity name is normalised to an initial capital only, for example
                    ' "PROJECTCODE" becomes "Projectcode", to match the cptext name attribute.
                    sEntityName = sEntityName.Substring(0, 1).ToUpper & sEntityName.Substring(1)
                    ' PP UDF
                    Dim opportunityNumberNode As System.Xml.XmlNode = oDom.SelectSingleNode("//udf/fields/fielditem/cptext[@name='" & sEntityName & "']")
                    If opportunityNumberNode IsNot Nothing Then
                        sXMLUDFValue = opportunityNumberNode.Attributes("value").Value
                    End If
                End If

                ' The opportunity name is trimmed before it is used in the lookup.
                If oDom.SelectSingleNode("//opportunity/name") IsNot Nothing Then sName = Trim(oDom.SelectSingleNode("//opportunity/name").InnerText)

                'To get OpportunityID, if only one opportunity has the given OpportunityNumber, return OpportunityID 
                ' else throw an error
                ' To get OpportunityId Id if only one Opportunity has the given name, return OpportunityId
                ' Else (If none or multiple active records match the combination) throw an error 
                'CP-3309
                sUUDF = GetOpportunityId(sName, sEntityName, sXMLUDFValue)
                ' The method stops only when the lookup recorded an error and produced no id; an
                ' id returned alongside an error is still used.
                If mCPEx.HasError And Len(sUUDF) = 0 Then
                    iRet = mCPEx.Number
                    oCPE.CopyError(mCPEx, True)
                    Exit Try
                End If
            End If


            oApiOpportunity.CPConnection = mCPCon

            'get opportunity
            iRet = oApiOpportunity.GetById(sUUDF)
            _Action = Albezo.Base.BusinessBase.CPObjectAction.Save
            If iRet = 0 Then
                'turn to api by set properties of it.
                If oDom.SelectSingleNode("//opportunity").HasChildNodes Then
                    'CP-3323 Resolution
                    iRet = oApiOpportunity.SetPropertiesByXML(oDom.SelectSingleNode("//opportunity").OuterXml, True)

                    If iRet = 0 Then
                        oApiOpportunity.OpportunityId = sUUDF
                        ' Update runs all validation, saving, UDF and workflow steps on the loaded
                        ' object; its errors land in that object's own error state.
                        iRet = oApiOpportunity.Update()
                    Else
                        oCPE.SetError(iRet, "Error in call to SetPropertiesByXML.", True, "")
                    End If

                    ' A failure from either SetPropertiesByXML or Update is reported with the
                    ' opportunity's name.
                    If iRet <> 0 Then
                        oCPE.SetError(iRet, "Error updating opportunity: " & oApiOpportunity.Name, True, "")
                    Else
                        oCPE.SetLogs(Albezo.Base.UIBase.CPLogLevelType.WorkflowLog, "Successful updating opportunity: " & oApiOpportunity.Name, "Update Opportunity")
                    End If
                End If
            Else
                oCPE.SetError(iRet, "GetByXML: Error retrieving opportunity data.", True, "")
            End If

        Catch ex As Exception
            oCPE.CopyError(ex, True)

        Finally
            ' Unlike the other methods, this one writes the logs through mCPEx after copying the
            ' local errors into it.
            mCPEx.CopyError(oCPE, False)
            mCPEx.WriteLogs(False)
            oCPE.Dispose()
            'dispose
            oDom = Nothing
            oApiOpportunity = Nothing
        End Try

        Return iRet
    End Function
#End Region
    ''' <summary>
    ''' Deletes the opportunity named by sId, or by the current OpportunityId when sId is empty.
    ''' </summary>
    Public Overrides Function Delete(Optional ByVal sId As String = "") As Integer
        Dim iRet As Integer
        Dim oCPE As ApiException = mCPEx.Clone
        Dim oCSLA As BusinessServices.Opportunity.OpportunityEntity = Nothing

#Region "Sets global error handling stuff and local error handling stuff"
        oCPE.SetSource(New StackFrame)
        oCPE.SetLogs(Albezo.Base.UIBase.CPLogLevelType.INFOLog, Me.OpportunityId, "OpportunityId:")
        mAction = Albezo.Base.BusinessBase.CPObjectAction.Delete

        InitializeGlobalContext()
#End Region


        Try

            ' A supplied sId replaces the current OpportunityId, so the object keeps pointing at
            ' the deleted record afterwards.
            If Len(sId) > 0 Then
                OpportunityId = sId
            End If
            oCPE.SetLogs(Albezo.Base.UIBase.CPLogLevelType.INFOLog, Me.OpportunityId, "OpportunityId:")
            If Not COMUtility.IsValidId(Me.OpportunityId, False) Then
                iRet = -7
                oCPE.SetError(-7, "[OpportunityId]:" & Me.OpportunityId, True, "")
            End If
            validateConnection()
            ' Exists("") falls back to Me.OpportunityId, which now holds sId if one was given.
            If Not Me.Exists("") Then
                iRet = -10
                oCPE.SetError(-10, "The Opportunity does not exist.", True, "")
            End If


            'get opportunity data
            oCSLA = BusinessServices.Opportunity.OpportunityEntity.GetOpportunity(New Guid(Me.OpportunityId), False, True, False, True)

            ' Delete only marks the entity; the Save below commits the deletion.
            oCSLA.Delete()

            If oCSLA.IsSavable Then
                Try
                    oCSLA.Save()
                    oCPE.SetLogs(Albezo.Base.UIBase.CPLogLevelType.TraceLog, Me.OpportunityId, "The opportunity has been deleted. A knowledge item for which you do not have access is associated with the opportunity and will remain in the database. OpportunityId:")
                Catch ex As Exception
                    oCPE.CopyError(ex, True)
                End Try
            Else
                ' When the entity cannot be saved, every broken rule becomes one line of the -1
                ' error text.
                Dim brokenRules As String
                Dim sBuilder As New System.Text.StringBuilder

                For Each rule In oCSLA.GetAllBrokenRules
                    sBuilder.AppendFormat("RuleName: {0} Description: {1}", rule.RuleName, rule.Description)
                    sBuilder.AppendLine()
                Next
                brokenRules = sBuilder.ToString

                oCPE.SetError(-1, brokenRules, False, "")
            End If

        Catch ex As Exception
            iRet = -1
            oCPE.CopyError(ex, True)
        Finally

            iRet = 0
            oCPE.SetLogs(Albezo.Base.UIBase.CPLogLevelType.TraceLog, 0, "Delete Opportunity successfully:")
            mCPEx.CopyError(oCPE, False)
            oCPE.WriteLogs(False)
            oCPE.Dispose()
            If _oOpportunity IsNot Nothing Then
                _oOpportunity = Nothing
            End If
        End Try

        Return iRet

    End Function

    ''' <summary>
    ''' Returns whether a non-deleted opportunity with sId, or the current OpportunityId, is
    ''' present; any exception yields False.
    ''' </summary>
    Public Overrides Function Exists(Optional ByVal sId As String = "") As Boolean

        Dim sSQL As String
        Dim oLookup As ApiLookup
        Dim oCPE As ApiException = mCPEx.Clone
        oCPE.SetSource(New StackFrame)


        Try
            If Len(sId) = 0 Then sId = Me.OpportunityId

            oCPE.SetLogs(Albezo.Base.UIBase.CPLogLevelType.INFOLog, sId, "[sId]:")

            If Not COMUtility.IsValidId(sId, True) Then
                oCPE.SetError(-7, "[sId]", True, "")
            End If


            validateConnection()

            ' Rows flagged Deleted=1 are treated as absent; the id is passed as a Guid parameter
            ' rather than concatenated into the SQL.
            sSQL = "SELECT 1 FROM Opportunity WITH (NOLOCK) WHERE Deleted=0 AND OpportunityId=?"

            Dim aryList As New ArrayList

            aryList.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@OpportunityId", DbType.Guid, COMUtility.String2Guid(sId, False)))

            oLookup = New ApiLookup
            oLookup.CPConnection = mCPCon
            ' Assigning to Exists sets the function's return value; it is also logged before
            ' Finally runs.
            Exists = oLookup.exists(sSQL, aryList)

            oCPE.SetLogs(Albezo.Base.UIBase.CPLogLevelType.TraceLog, Exists, "")

            aryList = Nothing

        Catch ex As Exception
            Exists = False
            oCPE.CopyError(ex, True)
        Finally
            mCPEx.CopyError(oCPE, False)
            oCPE.WriteLogs(False)
            oCPE = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns non-deleted opportunities ordered by name, limited to iRetRows rows when it is zero
    ''' or more; the default -1 returns all.
    ''' </summary>
    Public Overrides Function GetList(Optional ByVal iRetRows As Short = -1) As DataSet
        Dim sSQL As String
        Dim oReturn As DataSet
        Dim oCPE As ApiException = mCPEx.Clone

        oCPE.SetSource(New StackFrame)
        oCPE.SetLogs(Albezo.Base.UIBase.CPLogLevelType.INFOLog, CStr(iRetRows), "iRetRows:")

        oReturn = Nothing
        Try

            If iRetRows > -1 Then
                ' For example, iRetRows 25 produces "SELECT  TOP 25 OpportunityId, ..." and
                ' iRetRows 0 produces TOP 0, an empty result.
                sSQL = "SELECT " & IIf(iRetRows >= 0, " TOP " & iRetRows.ToString, String.Empty) & " OpportunityId, CustomerId, Name, AlternateName FROM Opportunity WITH (NOLOCK) WHERE Deleted = 0 Order By Name"
            Else
                sSQL = "SELECT OpportunityId, CustomerId, Name, AlternateName" _
                & " FROM Opportunity" _
                & " WITH (NOLOCK) WHERE Deleted=0 ORDER BY Name"
            End If

            validateConnection()

            Dim lookup As New ApiLookup
            lookup.CPConnection = mCPCon
            oReturn = lookup.executeDataSet(sSQL, Nothing, CommandType.Text)

            ' An error recorded by the lookup discards the DataSet, so callers get Nothing and
            ' read the details from mCPEx.
            If lookup.CPException.HasError Then
                oCPE.CopyError(lookup.CPException, False)
                oReturn = Nothing
            End If

            lookup = Nothing

        Catch ex As Exception
            oReturn = Nothing
            oCPE.CopyError(ex, True)
        Finally
            mCPEx.CopyError(oCPE, False)
            oCPE.WriteLogs(False)
            oCPE = Nothing
        End Try

        Return oReturn

    End Function

    ''Fix defect 14535 
    ''' <summary>
    ''' To get the template xml for create the opportunity, you can assign values to the node and call create to create
    ''' </summary>
    Public Function GetXMLStructure() As String
        ' Returns the stored XML template unchanged; its nodes can be filled in and passed to
        ' create an opportunity.
        Return _OpportunityXMLTemplate
    End Function

End Class
