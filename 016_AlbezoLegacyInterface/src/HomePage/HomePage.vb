' Serves a home page's data to COM clients. Each method takes a resource identifier, and
' GetMyReports also takes a language and two flags. The method runs parameterised SQL or stored
' procedures through the inherited MainExecute and MainExecuteSP helpers and returns an ADO
' recordset, a scalar or a dictionary. No method calls another, and the only shared value is
' msConnectionString, which every query uses. On a failure, each method's On Error handler closes
' any recordset it opened and returns Nothing, DBNull or 0; all but GetSponsorReminder also call
' RaiseErrorToEventLog. GetMyUtilization does the only arithmetic, folding rows from two
' procedures and one table into a single in-memory recordset of current and previous month totals.
Imports System.Data.SqlClient
Imports A2ASE

Namespace HomePage
    ''' <summary>
    ''' The ProgId, Guid and AutoDual interface expose this class to COM clients that create it by
    ''' name, so changing any of them breaks existing registrations and late-bound callers.
    ''' </summary>
    <System.Runtime.InteropServices.ProgId("CPHomePage.HomePage"), System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual), System.Runtime.InteropServices.Guid("baec3aa9-c657-4dff-8f50-d7efa0e73b8b"), System.Runtime.InteropServices.ComVisible(True)> Public Class HomePage
        Inherits Executor 'class from Albezo.LegacyInterface.Shared 

        Const msOBJECT_NAME As String = "Albezo.HomePage.HomePage"

        'Used to return Resource specific features
        Public Function GetUserFeatures(ByVal ResourceID) As Object
            Dim oDict As Object
            Dim arrFeatures As New List(Of String)
            Dim sFeature As String = String.Empty

            On Error GoTo err_
            ' The dictionary is created late-bound by ProgID, so its Add method is resolved at run
            ' time rather than checked at compile time.
            oDict = CreateObject("caprock.dictionary")
            ' FeatureCache returns the feature names for the resource; they are copied into a list
            ' before being put into the dictionary.
            arrFeatures.AddRange(FeatureCache.GetResourceFeatures(ResourceID.ToString()))

            For Each sFeature In arrFeatures
                ' Each feature is stored with itself as both key and value, so callers can test
                ' membership by key.
                oDict.Add(sFeature.ToString, sFeature.ToString)
            Next

            GetUserFeatures = oDict
            oDict = Nothing
            Exit Function
' On any failure the caller gets Nothing instead of a partly filled dictionary, and the error is
' logged.
err_:
            GetUserFeatures = Nothing
            RaiseErrorToEventLog(True)
        End Function

        Function GetResBaseCur(ByVal ResourceId) As Object
            Dim sSQL As String
            Dim oRscrd As ADODB.Recordset

            On Error GoTo err_

            ' Reads the resource's base currency from the first matching row.
            sSQL = "SELECT BaseCurrency FROM Resources  WITH (NOLOCK) WHERE ResourceId = ?"
            Dim args(0) As Object
            ' Each parameter is described as an array of name, ADO type, direction, size and
            ' value; Nothing is passed as the size for fixed-width adChar.
            args(0) = New Object() {"ResourceId", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, Nothing, ResourceId}
            oRscrd = MainExecute(msConnectionString, msConnectionString, True, sSQL, New Object() {args})

            If Not oRscrd.EOF Then
                GetResBaseCur = oRscrd.Fields("BaseCurrency").Value
            Else
                ' A resource with no row in Resources gets "USD" rather than an empty value.
                GetResBaseCur = "USD"
            End If

            oRscrd.Close()
            oRscrd.ActiveConnection = Nothing
            oRscrd = Nothing
            Exit Function
' The error path returns DBNull.Value, which callers can tell apart from both a real currency and
' the "USD" default.
err_:
            If Not oRscrd Is Nothing Then
                If oRscrd.State = ADODB.ObjectStateEnum.adStateOpen Then
                    oRscrd.Close()
                End If
                oRscrd = Nothing
            End If
            GetResBaseCur = DBNull.Value
            RaiseErrorToEventLog(True)
        End Function


        ''' <summary>
        '''     This function returns the best template for this resource.  No security checking is
        '''     applied at this level, by virtue of the fact that WebItems are either shared or not.  
        '''     Features have no meaning for WebItems.
        ''' </summary>
        Function GetTemplate(ByVal Template) As ADODB.Recordset
            Dim sSQL As String
            Dim oRscrd As ADODB.Recordset
            Dim arg(0) As Object

            GetTemplate = Nothing
            On Error GoTo err_
            sSQL = "SELECT TemplateId from WebTemplate  WITH (NOLOCK) where Name = ?"
            ' The name parameter is sent as a variable-length Unicode string whose size is its own
            ' length, so a 7-character name is declared with size 7.
            arg(0) = New Object() {"Template", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, Len(Template), Template}
            oRscrd = MainExecute(msConnectionString, msConnectionString, True, sSQL, New Object() {arg})

            ' When no template has this name, this block is skipped and the function returns the
            ' Nothing set above.
            If Not oRscrd.EOF Then
                Dim templateId As String = CStr(oRscrd.Fields("TemplateId").Value)
                ' The lookup recordset is closed and cleared before the second query, so the
                ' cleanup block below only acts on it in the not-found case.
                oRscrd.Close()
                oRscrd = Nothing

                ' The DateDiff tests keep items whose window covers today: Date1 less than one day
                ' ahead means it falls on or before today, and Date2 more than one day back means
                ' it falls today or later. Only shared, undeleted items are returned, ordered by
                ' ItemId.
                sSQL = "SELECT W.ItemId, WD.Date1, WD.Date2, W.Name, W.AlternateName, W.CreatedOn, W.Description from WebItem W  WITH (NOLOCK), WebItemData WD  WITH (NOLOCK) where W.TemplateId = ? and W.Shared = 1 and W.deleted = 0 and W.ItemId=WD.ItemId and (DateDiff(day, GetDate(), WD.Date1) < 1) and (DateDiff(day, GetDate(), WD.Date2) > -1) order by W.ItemId"

                arg(0) = New Object() {"TemplateID", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, Nothing, templateId}
                ' The item recordset is handed to the caller still open, so the caller owns
                ' closing it.
                GetTemplate = MainExecute(msConnectionString, msConnectionString, True, sSQL, New Object() {arg})
            End If

            ' This only runs when the template lookup found no row, closing the empty lookup
            ' recordset before returning Nothing.
            If Not oRscrd Is Nothing Then
                oRscrd.Close()
                oRscrd.ActiveConnection = Nothing
                oRscrd = Nothing
            End If
            Exit Function
err_:

            If Not oRscrd Is Nothing Then
                If oRscrd.State = ADODB.ObjectStateEnum.adStateOpen Then
                    oRscrd.Close()
                End If
                oRscrd = Nothing
            End If
            GetTemplate = Nothing
            RaiseErrorToEventLog(True)
        End Function

        Function GetNewWebItems(ByVal ResourceId) As Object

            Dim oRscrd As ADODB.Recordset
            Dim args(0) As Object
            On Error GoTo err_

            ' ResourceId is converted with CStr before it is bound as a fixed-width char
            ' parameter.
            args(0) = New Object() {"ResourceId", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, Nothing, CStr(ResourceId)}
            oRscrd = MainExecuteSP(msConnectionString, msConnectionString, True, "GetNewWebItems", New Object() {args})

            ' Reads NewItems from the first row without checking EOF; if the procedure returns no
            ' row, the field access raises and the handler returns 0.
            GetNewWebItems = oRscrd.Fields("NewItems").Value

            oRscrd.Close()
            oRscrd.ActiveConnection = Nothing
            oRscrd = Nothing
            Exit Function
err_:
            If Not oRscrd Is Nothing Then
                If oRscrd.State = ADODB.ObjectStateEnum.adStateOpen Then
                    oRscrd.Close()
                End If
                oRscrd = Nothing
            End If
            ' A failure reports 0 new items, so callers cannot tell an error from an empty count.
            GetNewWebItems = 0
            RaiseErrorToEventLog(True)
        End Function

        '-----------------------------------------------------------------------------------------------------
        ' Function:     GetInOutStatus
        ' Purpose:      This function is used for Status Dialog Box.
        ' Parameters:   ResourceId - Resource Id
        ' Returns:      Recordset containing information to fill the dialog
        '-----------------------------------------------------------------------------------------------------
        Function GetInOutStatus(ByVal ResourceId) As ADODB.Recordset
            Dim sSQL As String
            Dim args(0) As Object
            On Error GoTo err_


            ' Returns the resource's in/out status and message as an open recordset the caller
            ' must close.
            sSQL = "SELECT InOutStatus, InOutMsg FROM ResourceExtension  WITH (NOLOCK) WHERE ResourceId = ?"
            args(0) = New Object() {"ResourceId", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, Nothing, ResourceId}

            ' Return leaves before the err_ label, so the handler below only runs on an error.
            Return MainExecute(msConnectionString, msConnectionString, True, sSQL, New Object() {args})

err_:
            GetInOutStatus = Nothing
            RaiseErrorToEventLog(True)
        End Function
        '-----------------------------------------------------------------------------------------------------
        ' Function:     GetMyUtilization
        ' Purpose:      Running stored procedure MyUtilization and creating and returning "on the fly" 
        '               recordset that contains all calculated utilizations
        ' Parameters:   ResourceId - Resource Id
        ' Returns:      "on the fly" recordset
        '-----------------------------------------------------------------------------------------------------
        Function GetMyUtilization(ByVal ResourceId) As ADODB.Recordset

            Dim oRscrd As ADODB.Recordset   'stores all records from myutilization sp call
            Dim sSQL As String              'stores sql string
            Dim arg(0) As Object

            ' Current-month accumulators; Bill and UnBill together make up total hours, while the
            ' two Util totals only gather rows flagged to affect utilization.
            Dim dCurrBillHoursHTB As Double = 0
            Dim dCurrUnBillHoursHTB As Double = 0
            Dim dCurrTotalHours As Double = 0
            Dim dCurrBillUtilHoursHTB As Double = 0
            Dim dCurrTotalUtilHoursHTB As Double = 0
            Dim dCurrPercent As Double = 0

            ' Previous-month accumulators, filled by the same rules as the current-month set.
            Dim dPrevBillHoursHTB As Double = 0
            Dim dPrevUnBillHoursHTB As Double = 0
            Dim dPrevTotalHours As Double = 0
            Dim dPrevBillUtilHoursHTB As Double = 0
            Dim dPrevTotalUtilHoursHTB As Double = 0
            Dim dPrevPercent As Double = 0

            'write off variables
            Dim dCurrWriteOffTotalUtilHours As Double = 0
            Dim dPrevWriteOffTotalUtilHours As Double = 0

            Dim dAnnTargetHours As Double = 0

            On Error GoTo err_

            'GET RESOURCE UTILIZATION and store into the recodset
            arg(0) = New Object() {"P1", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, Nothing, ResourceId}
            ' MyUtilization returns one row per entry, with Mth telling current month (0) from any
            ' other value, which counts as previous month.
            oRscrd = MainExecuteSP(msConnectionString, msConnectionString, True, "MyUtilization", New Object() {arg})

            If Not oRscrd.EOF Then
                While Not oRscrd.EOF                                'continue while there are records in the recordset (rows)
                    ' Any Mth value other than 0 falls into the previous-month branch below, not
                    ' only 1.
                    If oRscrd.Fields("Mth").Value = 0 Then          'if that's CurrentMonth
                        If oRscrd.Fields("Billable").Value = 1 Then     'if that's BillableEntity
                            ' For a billable timesheet row with Reg=8, Overt=2, EngOverTime=0 and
                            ' AffUtil=1, bill hours grow by 8, unbilled by 2, billable utilization
                            ' by 8 and total utilization by 10.
                            If oRscrd.Fields("Type").Value = 1 Then     'if that's TimeSheetEntityDetails
                                dCurrBillHoursHTB = dCurrBillHoursHTB + oRscrd.Fields("Reg").Value
                                If oRscrd.Fields("EngOverTime").Value = 1 Then  'if OverTime should be billed
                                    dCurrBillHoursHTB = dCurrBillHoursHTB + oRscrd.Fields("Overt").Value
                                Else
                                    dCurrUnBillHoursHTB = dCurrUnBillHoursHTB + oRscrd.Fields("Overt").Value
                                End If
                                ' Only rows flagged with AffUtil feed the utilization totals; bill
                                ' and unbill hours are counted either way.
                                If oRscrd.Fields("AffUtil").Value = 1 Then
                                    dCurrBillUtilHoursHTB = dCurrBillUtilHoursHTB + oRscrd.Fields("Reg").Value
                                    If oRscrd.Fields("EngOverTime").Value = 1 Then  'if OverTime should be billed
                                        dCurrBillUtilHoursHTB = dCurrBillUtilHoursHTB + oRscrd.Fields("Overt").Value
                                    End If
                                    dCurrTotalUtilHoursHTB = dCurrTotalUtilHoursHTB + oRscrd.Fields("Reg").Value + oRscrd.Fields("Overt").Value
                                End If
                            ElseIf oRscrd.Fields("Type").Value = 2 Then   'if that's ExpenseEntryDetails
                                dCurrBillHoursHTB = dCurrBillHoursHTB + oRscrd.Fields("Reg").Value
                                dCurrBillUtilHoursHTB = dCurrBillUtilHoursHTB + oRscrd.Fields("Reg").Value
                                dCurrTotalUtilHoursHTB = dCurrTotalUtilHoursHTB + oRscrd.Fields("Reg").Value + oRscrd.Fields("Overt").Value
                                If oRscrd.Fields("EngOverTime").Value = 1 Then  'if OverTime should be billed
                                    dCurrBillHoursHTB = dCurrBillHoursHTB + oRscrd.Fields("Overt").Value
                                    dCurrBillUtilHoursHTB = dCurrBillUtilHoursHTB + oRscrd.Fields("Overt").Value
                                Else
                                    dCurrUnBillHoursHTB = dCurrUnBillHoursHTB + oRscrd.Fields("Overt").Value
                                End If
                            ElseIf oRscrd.Fields("Type").Value = 3 Then   'if that's AdjustmentDetails
                                dCurrBillHoursHTB = dCurrBillHoursHTB + oRscrd.Fields("NewReg").Value + oRscrd.Fields("NewOvert").Value
                                dCurrBillUtilHoursHTB = dCurrBillUtilHoursHTB + oRscrd.Fields("NewReg").Value + oRscrd.Fields("NewOvert").Value
                                dCurrTotalUtilHoursHTB = dCurrTotalUtilHoursHTB + oRscrd.Fields("NewReg").Value + oRscrd.Fields("NewOvert").Value
                                Dim dDroppedHours As Double = oRscrd.Fields("Reg").Value + oRscrd.Fields("Overt").Value - (oRscrd.Fields("NewReg").Value + oRscrd.Fields("NewOvert").Value)
                                ' When the adjustment raises hours above the original, the
                                ' difference is negative and is clamped to 0 so unbilled hours
                                ' never shrink.
                                If dDroppedHours < 0 Then
                                    dDroppedHours = 0
                                End If
                                dCurrUnBillHoursHTB = dCurrUnBillHoursHTB + dDroppedHours
                            End If
                        Else
                            ' Non-billable rows add all their hours to unbilled and count toward
                            ' total utilization only when AffUtil is set, never toward billable
                            ' utilization.
                            dCurrUnBillHoursHTB = dCurrUnBillHoursHTB + oRscrd.Fields("Reg").Value + oRscrd.Fields("Overt").Value
                            If oRscrd.Fields("AffUtil").Value = 1 Then
                                dCurrTotalUtilHoursHTB = dCurrTotalUtilHoursHTB + oRscrd.Fields("Reg").Value + oRscrd.Fields("Overt").Value
                            End If
                        End If
                    Else
                        ' The previous-month branch mirrors the current-month branch field for
                        ' field, so a change to one rule must be made in both.
                        If oRscrd.Fields("Billable").Value = 1 Then     'if that's BillableEntity
                            If oRscrd.Fields("Type").Value = 1 Then     'if that's TimeSheetEntityDetails
                                dPrevBillHoursHTB = dPrevBillHoursHTB + oRscrd.Fields("Reg").Value
                                If oRscrd.Fields("EngOverTime").Value = 1 Then  'if OverTime should be billed
                                    dPrevBillHoursHTB = dPrevBillHoursHTB + oRscrd.Fields("Overt").Value
                                Else
                                    dPrevUnBillHoursHTB = dPrevUnBillHoursHTB + oRscrd.Fields("Overt").Value
                                End If
                                If oRscrd.Fields("AffUtil").Value = 1 Then
                                    dPrevBillUtilHoursHTB = dPrevBillUtilHoursHTB + oRscrd.Fields("Reg").Value
                                    If oRscrd.Fields("EngOverTime").Value = 1 Then  'if OverTime should be billed
                                        dPrevBillUtilHoursHTB = dPrevBillUtilHoursHTB + oRscrd.Fields("Overt").Value
                                    End If
                                    dPrevTotalUtilHoursHTB = dPrevTotalUtilHoursHTB + oRscrd.Fields("Reg").Value + oRscrd.Fields("Overt").Value
                                End If
                            ElseIf oRscrd.Fields("Type").Value = 2 Then   'if that's ExpenseEntryDetails
                                dPrevBillHoursHTB = dPrevBillHoursHTB + oRscrd.Fields("Reg").Value
                                dPrevBillUtilHoursHTB = dPrevBillUtilHoursHTB + oRscrd.Fields("Reg").Value
                                dPrevTotalUtilHoursHTB = dPrevTotalUtilHoursHTB + oRscrd.Fields("Reg").Value + oRscrd.Fields("Overt").Value
                                If oRscrd.Fields("EngOverTime").Value = 1 Then  'if OverTime should be billed
                                    dPrevBillHoursHTB = dPrevBillHoursHTB + oRscrd.Fields("Overt").Value
                                    dPrevBillUtilHoursHTB = dPrevBillUtilHoursHTB + oRscrd.Fields("Overt").Value
                                Else
                                    dPrevUnBillHoursHTB = dPrevUnBillHoursHTB + oRscrd.Fields("Overt").Value
                                End If
                            ElseIf oRscrd.Fields("Type").Value = 3 Then   'if that's AdjustmentDetails
                                dPrevBillHoursHTB = dPrevBillHoursHTB + oRscrd.Fields("NewReg").Value + oRscrd.Fields("NewOvert").Value
                                dPrevBillUtilHoursHTB = dPrevBillUtilHoursHTB + oRscrd.Fields("NewReg").Value + oRscrd.Fields("NewOvert").Value
                                dPrevTotalUtilHoursHTB = dPrevTotalUtilHoursHTB + oRscrd.Fields("NewReg").Value + oRscrd.Fields("NewOvert").Value

                                'if the adjustment is less then the original training time entered, then adjust the training time down
                                Dim dDroppedHours As Double = oRscrd.Fields("Reg").Value + oRscrd.Fields("Overt").Value - (oRscrd.Fields("NewReg").Value + oRscrd.Fields("NewOvert").Value)
                                If dDroppedHours < 0 Then
                                    dDroppedHours = 0
                                End If
                                dPrevUnBillHoursHTB = dPrevUnBillHoursHTB + dDroppedHours
                            End If
                        Else
                            dPrevUnBillHoursHTB = dPrevUnBillHoursHTB + oRscrd.Fields("Reg").Value + oRscrd.Fields("Overt").Value
                            If oRscrd.Fields("AffUtil").Value = 1 Then
                                dPrevTotalUtilHoursHTB = dPrevTotalUtilHoursHTB + oRscrd.Fields("Reg").Value + oRscrd.Fields("Overt").Value
                            End If
                        End If
                    End If
                    oRscrd.MoveNext()
                End While
                ' Total hours are derived after the loop from the two accumulators, for example 30
                ' billed plus 10 unbilled gives 40.
                dCurrTotalHours = dCurrBillHoursHTB + dCurrUnBillHoursHTB
                dPrevTotalHours = dPrevBillHoursHTB + dPrevUnBillHoursHTB
                ' The percentage is left at 0 when there are no hours, which avoids dividing by
                ' zero; with 30 of 40 hours billed it is 75.
                If dCurrTotalHours <> 0 Then
                    dCurrPercent = (dCurrBillHoursHTB / dCurrTotalHours) * 100
                End If
                If dPrevTotalHours <> 0 Then
                    dPrevPercent = (dPrevBillHoursHTB / dPrevTotalHours) * 100
                End If
            End If

            ' The recordset is closed before being reused for the next procedure call.
            oRscrd.Close()
            oRscrd = Nothing
            'return all write offs
            arg(0) = New Object() {"P1", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, Nothing, ResourceId}
            ' GetMyWriteOff returns rows split by Mth the same way, with AmountWrittenOff counted
            ' only when AffectUtilization is 1.
            oRscrd = MainExecuteSP(msConnectionString, msConnectionString, True, "GetMyWriteOff", New Object() {arg})

            If Not oRscrd.EOF Then
                While Not oRscrd.EOF
                    If oRscrd.Fields("Mth").Value = 0 Then          'if that's CurrentMonth
                        If oRscrd.Fields("AffectUtilization").Value = 1 Then
                            dCurrWriteOffTotalUtilHours = dCurrWriteOffTotalUtilHours + oRscrd.Fields("AmountWrittenOff").Value
                        End If
                    Else
                        If oRscrd.Fields("AffectUtilization").Value = 1 Then
                            dPrevWriteOffTotalUtilHours = dPrevWriteOffTotalUtilHours + oRscrd.Fields("AmountWrittenOff").Value
                        End If
                    End If
                    oRscrd.MoveNext()
                End While

                'if there was a write off, then subtract the write off out of the utilization total
                dCurrBillUtilHoursHTB = dCurrBillUtilHoursHTB - dCurrWriteOffTotalUtilHours
                dCurrTotalUtilHoursHTB = dCurrTotalUtilHoursHTB - dCurrWriteOffTotalUtilHours
                dPrevBillUtilHoursHTB = dPrevBillUtilHoursHTB - dPrevWriteOffTotalUtilHours
                dPrevTotalUtilHoursHTB = dPrevTotalUtilHoursHTB - dPrevWriteOffTotalUtilHours

            End If

            oRscrd.Close()
            oRscrd = Nothing

            'get the annual target hours, store into the recordset
            'If setHours is turned off on resource payroll then
            'populate by resource extension
            'If setHours For now just bring it in as the way the stored procedure is depends on it being turned off
            sSQL = "Select AnnualTargetHours from ResourcePayroll  WITH (NOLOCK) where resourceId = ?"
            ' This reuses arg as filled for GetMyWriteOff, so the same ResourceId fills this
            ' query's single placeholder.
            oRscrd = MainExecute(msConnectionString, msConnectionString, True, sSQL, New Object() {arg})

            If Not (oRscrd.EOF) Then
                ' Without a ResourcePayroll row the annual target stays 0, giving a monthly target
                ' of 0.
                dAnnTargetHours = oRscrd.Fields("AnnualTargetHours").Value
            End If

            oRscrd.Close()
            oRscrd = Nothing

            'start creating on the fly recordset
            '(add all needed fields and store all calculated utilizations)
            oRscrd = New ADODB.Recordset
            With oRscrd
                .Fields.Append("CurrBillHours", ADODB.DataTypeEnum.adDouble)
                .Fields.Append("CurrUnBillHours", ADODB.DataTypeEnum.adDouble)
                .Fields.Append("CurrTotalHours", ADODB.DataTypeEnum.adDouble)
                .Fields.Append("CurrPercent", ADODB.DataTypeEnum.adDouble)
                .Fields.Append("CurrBillUtilHours", ADODB.DataTypeEnum.adDouble)
                .Fields.Append("CurrTotalUtilHours", ADODB.DataTypeEnum.adDouble)
                .Fields.Append("PrevBillHours", ADODB.DataTypeEnum.adDouble)
                .Fields.Append("PrevUnBillHours", ADODB.DataTypeEnum.adDouble)
                .Fields.Append("PrevTotalHours", ADODB.DataTypeEnum.adDouble)
                .Fields.Append("PrevPercent", ADODB.DataTypeEnum.adDouble)
                .Fields.Append("PrevBillUtilHours", ADODB.DataTypeEnum.adDouble)
                .Fields.Append("PrevTotalUtilHours", ADODB.DataTypeEnum.adDouble)
                .Fields.Append("MonthlyTarget", ADODB.DataTypeEnum.adDouble)

                ' Fields must be appended before Open; after Open, AddNew and Update commit the
                ' single row.
                .Open()

                .AddNew()
                'current total hours
                .Fields("CurrBillHours").Value = dCurrBillHoursHTB
                .Fields("CurrUnBillHours").Value = dCurrUnBillHoursHTB
                .Fields("CurrTotalHours").Value = dCurrTotalHours
                .Fields("CurrPercent").Value = dCurrPercent
                .Fields("CurrBillUtilHours").Value = dCurrBillUtilHoursHTB
                .Fields("CurrTotalUtilHours").Value = dCurrTotalUtilHoursHTB
                'previous total hours
                .Fields("PrevBillHours").Value = dPrevBillHoursHTB
                .Fields("PrevUnBillHours").Value = dPrevUnBillHoursHTB
                .Fields("PrevTotalHours").Value = dPrevTotalHours
                .Fields("PrevPercent").Value = dPrevPercent
                .Fields("PrevBillUtilHours").Value = dPrevBillUtilHoursHTB
                .Fields("PrevTotalUtilHours").Value = dPrevTotalUtilHoursHTB
                ' The monthly target is the annual target spread evenly over twelve months, so
                ' 1800 annual hours give 150.
                .Fields("MonthlyTarget").Value = (dAnnTargetHours / 12)
                .Update()
            End With

            GetMyUtilization = oRscrd

            ' Only the local reference is released, since the caller holds the same object through
            ' the return value; it is closed here only when it reports an active command.
            If Not oRscrd Is Nothing Then
                If Not oRscrd.ActiveCommand Is Nothing Then
                    oRscrd.Close()
                    oRscrd.ActiveConnection = Nothing
                End If
                oRscrd = Nothing
            End If

            Exit Function
err_:
            ' On error any open recordset is closed and the caller gets Nothing instead of partial
            ' totals.
            If (oRscrd Is Nothing) = False Then
                If (oRscrd.State = ADODB.ObjectStateEnum.adStateOpen) Then oRscrd.Close()
                oRscrd = Nothing
            End If
            GetMyUtilization = Nothing
            RaiseErrorToEventLog(True)
        End Function

        '-----------------------------------------------------------------------------------------------------
        ' Function:     GetMyReports
        ' Purpose:      This function is used for MyReport.
        '               Main idea is to send this function the number of parameters and get back information
        '               that lists the reports that belongs to report bar that the resource belongs to
        ' Parameters:   ResourceId - Resource Id
        '               sLanguage - From GetLanguage()
        'FO-01586 : As PCID is used , no need to send sRegional
        ' Returns:      Recordset containing information to MyReports
        '-----------------------------------------------------------------------------------------------------
        Function GetMyReports(ByVal ResourceId, ByVal sLanguage, ByVal sITDFlag, ByVal sIEFlag) As ADODB.Recordset
            Dim sSQL As String                  'SQL select statement
            ' Five parameters are needed, one per ? placeholder in the five union branches, all
            ' bound to the same ResourceId in order.
            Dim arg(4) As Object

            On Error GoTo err_
            '9.0 FO-01586 : As PCID is used , no need to send sRegional
            sSQL = " SELECT rdd.Name, rdd.ASPString, rr.ReportIdentifier FROM ResourceReport rr  WITH (NOLOCK), ReportDefinitionDescription rdd  WITH (NOLOCK) , MultiPurposeResource mp  WITH (NOLOCK) " & _
            "WHERE rr.ReportIdentifier = rdd.ReportIdentifier AND rr.ResourceId = ? And rr.resourceId = mp.ResourceId And rr.ReportIdentifier = mp.Id "
            ' The flag is compared as text without regard to case, so "false" or "FALSE" limits
            ' both classic branches to rows with ASPReport = 0; any other value leaves them
            ' unfiltered.
            If sIEFlag.ToString.ToUpper = "FALSE" Then
                sSQL = sSQL & "And rdd.ASPReport = 0 "
            End If
            ' The second branch lists reports reached through the resource's roles via
            ' MultiPurposeRoles and ResourceRole.
            sSQL = sSQL & " Union SELECT rdd.Name, rdd.ASPString, rr.ReportIdentifier FROM ResourceReport rr  WITH (NOLOCK), ReportDefinitionDescription rdd  WITH (NOLOCK) , MultiPurposeRoles mpr  WITH (NOLOCK) , ResourceRole ro  WITH (NOLOCK) " & _
            "WHERE rr.ReportIdentifier = rdd.ReportIdentifier AND rr.ResourceId = ? And rr.ReportIdentifier = mpr.Id And mpr.RoleId = ro.RoleId and ro.ResourceId = rr.ResourceId "
            If sIEFlag.ToString.ToUpper = "FALSE" Then
                sSQL = sSQL & "And rdd.ASPReport = 0 "
            End If

            'start : Union logic of Designer Reports
            '----------------------------------------------------------------------
            'This Union logic is to display reports distributed from Albezo.
            '1.1. Reports assigned to multi purpose resource from Modify Object 
            '1.2. Reports assigned to mulit purpose role from Modify Object

            '2.1. Reports distributed to resource level in Reports Catalog dialog
            '2.2. Reports distributed to role level in Reports Catalog dialog

            sLanguage = Replace(CStr(sLanguage), "'", "''")
            ' Val turns the flag into a number, and a non-numeric value becomes 0, so only digits
            ' reach the SQL text.
            sITDFlag = Val(CStr(sITDFlag))

            ' The designer branches return the literal 'designer' in the ASPString position and
            ' take a localized name from f_getStringLookup, falling back to rp.Name when it yields
            ' null; only reports with Portal=0 are included.
            sSQL = sSQL & "Union " & _
                        "SELECT isnull(dbo.f_getStringLookup('" & sLanguage & "',rp.NamePCID," & sITDFlag & "), rp.Name) as name, 'designer', rr.ReportIdentifier " & _
                        "FROM ResourceReport rr  WITH (NOLOCK), Report rp  WITH (NOLOCK) , MultiPurposeResource mp  WITH (NOLOCK) " &
                        "WHERE rr.ReportIdentifier = rp.ReportId AND rr.ResourceId = ? " & _
                        "And rr.resourceId = mp.ResourceId And rr.ReportIdentifier = mp.Id and rp.Portal=0 " & _
                        "Union " & _
                        "SELECT isnull(dbo.f_getStringLookup('" & sLanguage & "',rp.NamePCID," & sITDFlag & "), rp.Name) as name, 'designer', rr.ReportIdentifier " & _
                        "FROM ResourceReport rr  WITH (NOLOCK), Report rp  WITH (NOLOCK) , MultiPurposeRoles mpr  WITH (NOLOCK) , ResourceRole ro  WITH (NOLOCK) " & _
                        "WHERE rr.ReportIdentifier = rp.ReportId AND rr.ResourceId = ? " & _
                        "And rr.ReportIdentifier = mpr.Id And mpr.RoleId = ro.RoleId and ro.ResourceId = rr.ResourceId and rp.Portal=0 " & _
                     " Union " & _
                        " SELECT isnull(dbo.f_getStringLookup('" & sLanguage & "',rp.NamePCID," & sITDFlag & "), rp.Name) as name, 'designer', rr.ReportIdentifier " & _
                            " FROM ResourceReport rr  WITH (NOLOCK), Report rp  WITH (NOLOCK) " & _
                            " WHERE rr.ReportIdentifier = rp.ReportId AND rr.ResourceId = ? " & _
                            " And rp.CreatedBy = rr.ResourceId and rp.Portal=0 " & _
                          " ORDER BY Name"

            'end : Union logic of Designer Reports
            '----------------------------------------------------------------------


            arg(0) = New Object() {"ResourceId1", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, Nothing, ResourceId}
            arg(1) = New Object() {"ResourceId2", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, Nothing, ResourceId}
            arg(2) = New Object() {"ResourceId2", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, Nothing, ResourceId}
            arg(3) = New Object() {"ResourceId2", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, Nothing, ResourceId}
            arg(4) = New Object() {"ResourceId2", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, Nothing, ResourceId}

            GetMyReports = MainExecute(msConnectionString, msConnectionString, True, sSQL, New Object() {arg})

            Exit Function
err_:
            GetMyReports = Nothing
            RaiseErrorToEventLog(True)
        End Function

        '-----------------------------------------------------------------------------------------------------
        ' Function:     GetMyLinks
        ' Purpose:      This function is used for MyHomePage Links.
        ' Parameters:   ResourceId - Resource Id
        ' Returns:      Recordset containing the resource's links
        '-----------------------------------------------------------------------------------------------------
        Function GetMyLinks(ByVal ResourceId) As ADODB.Recordset
            Dim sSQL As String
            Dim arg(0) As Object
            On Error GoTo err_

            ' Links are returned sorted by name, in an open recordset the caller must close.
            sSQL = "SELECT Name, URL FROM ResourceLink  WITH (NOLOCK) WHERE ResourceId = ? ORDER BY Name"
            arg(0) = New Object() {"ResourceID", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, Nothing, ResourceId}
            Return MainExecute(msConnectionString, msConnectionString, True, sSQL, New Object() {arg})
err_:
            GetMyLinks = Nothing
            RaiseErrorToEventLog(True)
        End Function

        Function GetSponsorReminder(ByVal ResourceId) As ADODB.Recordset
            Dim sSQL As String
            Dim oRscrd As ADODB.Recordset
            Dim arg(0) As Object

            On Error GoTo err_

            ' Reads the global reminder setting from the first row of GuestAccessSettings, with no
            ' filter by resource.
            sSQL = "SELECT RemindSponsor from GuestAccessSettings  WITH (NOLOCK)"
            oRscrd = MainExecute(msConnectionString, msConnectionString, True, sSQL)

            If Not oRscrd.EOF Then
                ' The setting is accepted as either 1 or True, since the column may come back as a
                ' number or a Boolean.
                If oRscrd.Fields("RemindSponsor").Value = 1 Or oRscrd.Fields("RemindSponsor").Value = True Then
                    oRscrd.Close()
                    oRscrd.ActiveConnection = Nothing
                    ' Lists the expiry dates of guest access this resource sponsors; isnull turns
                    ' a missing contact name into an empty string.
                    sSQL = "SELECT ga.ExpiryDate, isnull(c.Name,'') Name from GuestAccess ga  WITH (NOLOCK), Contact c  WITH (NOLOCK) where ga.ContactId = c.ContactId and ga.SponsorId = ?"
                    arg(0) = New Object() {"ResourceID", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, Nothing, ResourceId}
                    oRscrd = MainExecute(msConnectionString, msConnectionString, True, sSQL, New Object() {arg})
                    Return oRscrd
                Else
                    oRscrd.Close()
                    oRscrd.ActiveConnection = Nothing
                    ' With reminders switched off, the caller gets Nothing rather than an empty
                    ' recordset.
                    Return Nothing
                End If
            Else
                ' When the settings table has no row, the empty settings recordset itself is
                ' returned still open.
                Return oRscrd
            End If

' The handler closes any open recordset and returns Nothing; unlike the other methods, it does not
' call RaiseErrorToEventLog.
err_:
            If Not oRscrd Is Nothing Then
                If oRscrd.State = ADODB.ObjectStateEnum.adStateOpen Then
                    oRscrd.Close()
                End If
                oRscrd = Nothing
            End If
            Return Nothing
        End Function

        Public Function GetAttachments(ByVal ResourceId) As ADODB.Recordset
            Dim args(0) As Object
            On Error GoTo err_

            args(0) = New Object() {"ResourceID", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, Nothing, ResourceId}
            ' Returns the GetAttachments procedure's recordset directly; the err_ label is reached
            ' only when the call fails.
            Return MainExecuteSP(msConnectionString, msConnectionString, True, "GetAttachments", New Object() {args})

err_:
            GetAttachments = Nothing
            RaiseErrorToEventLog(True)
        End Function

    End Class    'HomePage

End Namespace
