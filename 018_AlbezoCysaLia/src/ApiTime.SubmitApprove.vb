' Partial ApiTime members that implement ITimeBase time-entry operations. Four lookup methods turn
' filtered name-value lists into single-table DataSets. XML-driven methods create or update one
' time record, and two period-level methods submit a timesheet or approve or reject time. Each
' method works on a clone of the instance's mCPEx, logging parameters and recording failures on
' the clone, and its Finally block hands the clone's results back to mCPEx. Create and update work
' through a second ApiTime that borrows this instance's connection and culture, so that object's
' mCPEx is merged too. The integer-returning methods use 0 for success and negative codes for
' failures, while the lookups return Nothing when an exception is caught.
Imports System
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Diagnostics
Imports System.Data
Imports System.Reflection
Imports System.EnterpriseServices
Imports System.Xml.Linq
Imports Csla
Imports Csla.Rules
Imports Albezo.Base.BusinessBase
Imports Albezo.CommonServices.Enumerations
Imports Albezo.GlobalServiceController
Imports Albezo.Base.UIBase
Imports Albezo.BusinessServices
Imports Albezo.BusinessServices.Timesheet
Imports Albezo.BusinessServices.TimeApproval
Imports Albezo.CommonServices.Shared
Imports Albezo.CommonServices


Partial Public Class ApiTime : Inherits APIEntityBase : Implements ITimeBase

#Region "Fields"

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Returns one table of work location groups, listed by
    ''' GetWorkLocationGroupsForTimeByInputLetter for the resource and task and narrowed by
    ''' sSearchString; when an exception is caught the result is Nothing and the error is in mCPEx.
    ''' </summary>
    Public Function GetWorkLocationGroups(sResourceId As String, sTaskId As String, Optional sSearchString As String = "") As DataSet Implements Albezo.Base.BusinessBase.ITimeBase.GetWorkLocationGroups
        ' The clone keeps this call's logs and errors apart until the Finally block copies them
        ' into mCPEx.
        Dim cpEx As ApiException = mCPEx.Clone
        cpEx.SetSource(New StackFrame)

        Dim WorkLocationGroups As Albezo.CommonServices.Shared.NameValueLists.WorkLocationGroupNameValueList
        Dim at As New Csla.Data.ObjectAdapter
        Dim ds As New DataSet

        cpEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Trace, "Get work location group list.", "[GetWorkLocationGroups]")

        Try
            cpEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameter, sResourceId, "sResourceId: ")
            cpEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameter, sTaskId, "sTaskId: ")

            ' Ids arrive as strings; New Guid further down throws FormatException on a malformed
            ' one, which ends in the Catch block with a Nothing result.
            If Not IsValidId(sResourceId) Then
                cpEx.SetError(-7, "The resource id is not valid.", True)
            End If

            If Not IsValidId(sTaskId) Then
                cpEx.SetError(-7, "The task id is not valid.", True)
            End If

            WorkLocationGroups = Albezo.CommonServices.Shared.NameValueLists.WorkLocationGroupNameValueList.GetWorkLocationGroupsForTimeByInputLetter(New Guid(sResourceId), New Guid(sTaskId), sSearchString)
            ' The returned list is a Collection of Guid/String pairs; its items are copied into a
            ' plain List, and ObjectAdapter.Fill builds a table from that list with one row per
            ' pair.
            Dim nvp As Collection(Of NameValueListBase(Of Guid, String).NameValuePair) = WorkLocationGroups
            Dim LocationGroups As New List(Of NameValueListBase(Of Guid, String).NameValuePair)
            at = New Csla.Data.ObjectAdapter
            For Each pair In nvp
                LocationGroups.Add(pair)
            Next
            at.Fill(ds, LocationGroups)

            ' Gives the first two generated columns API names in place of the pair's property
            ' names; if Fill produced fewer than two columns the indexer throws and the Catch
            ' returns Nothing.
            ds.Tables(0).Columns(0).ColumnName = "WorkLocationGroupId"
            ds.Tables(0).Columns(1).ColumnName = "Name"

            Return ds
        Catch ex As Exception
            ' Assigning the function name sets the value returned once the Catch finishes, so
            ' callers must test for Nothing and read mCPEx for the cause.
            GetWorkLocationGroups = Nothing
            cpEx.CopyError(ex, True)
        Finally
            ' Finally runs after Return ds as well, so merging and log writing happen on success
            ' and failure alike; the clone is disposed only after its contents are copied.
            mCPEx.CopyError(cpEx)
            mCPEx.WriteLogs()
            cpEx.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Same flow as GetWorkLocationGroups, with a third id, the work location group, that is also
    ''' checked and converted to a Guid; the result columns are WorkLocationId and Name.
    ''' </summary>
    Public Function GetWorkLocations(sResourceId As String, sTaskId As String, sWorkLocationGroupId As String, Optional sSearchString As String = "") As DataSet Implements Albezo.Base.BusinessBase.ITimeBase.GetWorkLocations
        Dim cpEx As ApiException = mCPEx.Clone
        cpEx.SetSource(New StackFrame)

        Dim WorkLocations As Albezo.CommonServices.Shared.NameValueLists.WorkLocationNameValueList
        Dim at As New Csla.Data.ObjectAdapter
        Dim ds As New DataSet

        cpEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Trace, "Get work location list.", "[GetWorkLocations]")

        Try
            cpEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameter, sResourceId, "sResourceId: ")
            cpEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameter, sTaskId, "sTaskId: ")
            cpEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameter, sWorkLocationGroupId, "sWorkLocationGroupId: ")

            If Not IsValidId(sResourceId) Then
                cpEx.SetError(-7, "The resource id is not valid.", True)
            End If

            cpEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameter, sTaskId, "sTaskId: ")

            If Not IsValidId(sTaskId) Then
                cpEx.SetError(-7, "The task id is not valid.", True)
            End If

            If Not IsValidId(sWorkLocationGroupId) Then
                cpEx.SetError(-7, "The WorkLocationGroupId is not valid.", True)
            End If


            ' All three strings must parse as Guids here; a malformed one throws into the Catch
            ' before the list is fetched.
            WorkLocations = Albezo.CommonServices.Shared.NameValueLists.WorkLocationNameValueList.GetWorkLocationsForTimeByInputLetter(New Guid(sResourceId), New Guid(sTaskId), New Guid(sWorkLocationGroupId), sSearchString)
            Dim nvp As Collection(Of NameValueListBase(Of Guid, String).NameValuePair) = WorkLocations
            Dim LocationGroups As New List(Of NameValueListBase(Of Guid, String).NameValuePair)
            at = New Csla.Data.ObjectAdapter
            For Each pair In nvp
                LocationGroups.Add(pair)
            Next
            at.Fill(ds, LocationGroups)

            ds.Tables(0).Columns(0).ColumnName = "WorkLocationId"
            ds.Tables(0).Columns(1).ColumnName = "Name"

            Return ds
        Catch ex As Exception
            GetWorkLocations = Nothing
            cpEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(cpEx)
            mCPEx.WriteLogs()
            cpEx.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Same flow as GetWorkLocationGroups, built on the work code category list for the resource
    ''' and task; the result columns are WorkCodeCategoryId and Name.
    ''' </summary>
    Public Function GetWorkCodeCategories(sResourceId As String, sTaskId As String, Optional sSearchString As String = "") As DataSet Implements Albezo.Base.BusinessBase.ITimeBase.GetWorkCodeCategories
        Dim cpEx As ApiException = mCPEx.Clone
        cpEx.SetSource(New StackFrame)

        Dim WorkCodeCategories As Albezo.CommonServices.Shared.NameValueLists.WorkCodeCategoriesNameValueList
        Dim at As New Csla.Data.ObjectAdapter
        Dim ds As New DataSet

        cpEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Trace, "Get work code category list.", "[GetWorkCodeCategories]")

        Try
            cpEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameter, sResourceId, "sResourceId: ")
            cpEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameter, sTaskId, "sTaskId: ")

            If Not IsValidId(sResourceId) Then
                cpEx.SetError(-7, "The resource id is not valid.", True)
            End If

            cpEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameter, sTaskId, "sTaskId: ")

            If Not IsValidId(sTaskId) Then
                cpEx.SetError(-7, "The task id is not valid.", True)
            End If

            WorkCodeCategories = Albezo.CommonServices.Shared.NameValueLists.WorkCodeCategoriesNameValueList.GetWorkCodeCategoriesForTimeByInputLetter(New Guid(sResourceId), New Guid(sTaskId), sSearchString)
            Dim nvp As Collection(Of NameValueListBase(Of Guid, String).NameValuePair) = WorkCodeCategories
            Dim LocationGroups As New List(Of NameValueListBase(Of Guid, String).NameValuePair)
            at = New Csla.Data.ObjectAdapter
            For Each pair In nvp
                LocationGroups.Add(pair)
            Next
            at.Fill(ds, LocationGroups)

            ds.Tables(0).Columns(0).ColumnName = "WorkCodeCategoryId"
            ds.Tables(0).Columns(1).ColumnName = "Name"

            Return ds
        Catch ex As Exception
            GetWorkCodeCategories = Nothing
            cpEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(cpEx)
            mCPEx.WriteLogs()
            cpEx.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Same flow as GetWorkLocations, with the work code category id as the third filter; the
    ''' result columns are WorkCodeId and Name.
    ''' </summary>
    Public Function GetWorkCodes(sResourceId As String, sTaskId As String, sWorkCodeCategoryId As String, Optional sSearchString As String = "") As DataSet Implements Albezo.Base.BusinessBase.ITimeBase.GetWorkCodes
        Dim cpEx As ApiException = mCPEx.Clone
        cpEx.SetSource(New StackFrame)

        Dim WorkCodes As Albezo.CommonServices.Shared.NameValueLists.WorkCodesNameValueList
        Dim at As New Csla.Data.ObjectAdapter
        Dim ds As New DataSet

        cpEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Trace, "Get work code list.", "[GetWorkCodes]")

        Try
            cpEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameter, sResourceId, "sResourceId: ")
            cpEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameter, sTaskId, "sTaskId: ")
            cpEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameter, sWorkCodeCategoryId, "sWorkCodeCategoryId: ")

            If Not IsValidId(sResourceId) Then
                cpEx.SetError(-7, "The resource id is not valid.", True)
            End If

            cpEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameter, sTaskId, "sTaskId: ")

            If Not IsValidId(sTaskId) Then
                cpEx.SetError(-7, "The task id is not valid.", True)
            End If

            If Not IsValidId(sWorkCodeCategoryId) Then
                cpEx.SetError(-7, "The WorkCodeCategoryId is not valid.", True)
            End If


            ' The category id narrows the codes together with the resource and task, and
            ' sSearchString is passed through unchanged; an empty string is the default.
            WorkCodes = Albezo.CommonServices.Shared.NameValueLists.WorkCodesNameValueList.GetWorkCodesForTimeByInputLetter(New Guid(sResourceId), New Guid(sTaskId), New Guid(sWorkCodeCategoryId), sSearchString)
            Dim nvp As Collection(Of NameValueListBase(Of Guid, String).NameValuePair) = WorkCodes
            Dim LocationGroups As New List(Of NameValueListBase(Of Guid, String).NameValuePair)
            at = New Csla.Data.ObjectAdapter
            For Each pair In nvp
                LocationGroups.Add(pair)
            Next
            at.Fill(ds, LocationGroups)

            ds.Tables(0).Columns(0).ColumnName = "WorkCodeId"
            ds.Tables(0).Columns(1).ColumnName = "Name"

            Return ds
        Catch ex As Exception
            GetWorkCodes = Nothing
            cpEx.CopyError(ex, True)
        Finally
            mCPEx.CopyError(cpEx)
            mCPEx.WriteLogs()
            cpEx.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Builds a new time record from an XML fragment and saves it through Add, returning 0 on
    ''' success or a negative code; lRet starts at -9, so a path that never assigns it still reports
    ''' failure.
    ''' </summary>
    Public Function CreateByXML(sXML As String, Optional ByRef sId As String = "") As Integer Implements ITimeBase.CreateByXML
        Dim sMethod As New StackFrame
        Dim root As XElement
        Dim cpEx As ApiException = mCPEx.Clone
        ' The new record lives in a separate ApiTime, which gets this instance's connection and
        ' client culture before any data call.
        Dim objTime As New ApiTime
        Dim lRet As Integer = -9

        Try
            cpEx.SetSource(sMethod)
            sMethod = Nothing
            _Action = Albezo.Base.BusinessBase.CPObjectAction.Create
            cpEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameter, "sXML", "")
            cpEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Trace, "Begin ApiTime.CreateByXML", "CreateByXML")

            ' CleanXMLString runs before parsing; XElement.Parse throws on malformed XML, and the
            ' Catch records that while lRet stays -9.
            root = XElement.Parse(COMUtility.CleanXMLString(sXML))
            objTime.CPConnection = mCPCon
            objTime.CPClientCulture = mClientCulture
            ' A root without child elements skips both loading and saving, so lRet stays -9 and no
            ' error is set on the clone.
            If Not root Is Nothing And root.HasElements Then
                ' Add runs only when loading the properties returned 0; sId is ByRef here and is
                ' passed straight to Add.
                lRet = objTime.SetPropertiesByXML(root.ToString, True)
                If lRet = 0 Then
                    lRet = objTime.Add(sId)
                Else
                    cpEx.SetError(lRet, "Error in CreateByXML.")
                End If

                ' This check covers both a loading failure and an Add failure, so a loading
                ' failure is recorded twice: once above and once here with the extra flag.
                If lRet <> 0 Then
                    cpEx.SetError(lRet, "Error in CreateByXML", True)
                Else
                    cpEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Trace, "Successful creating time record: " & objTime.Description, "Create Time")
                End If
            End If


        Catch ex As Exception
            cpEx.CopyError(ex, True)
        Finally
            ' The child object's errors are merged first and then this call's clone, so mCPEx
            ' holds both before the logs are written.
            mCPEx.CopyError(objTime.mCPEx)
            mCPEx.CopyError(cpEx)
            mCPEx.WriteLogs()
            cpEx.Dispose()

            root = Nothing
            objTime = Nothing

        End Try

        Return lRet
    End Function

    ''' <summary>
    ''' Loads an existing time record, applies the XML values over it and saves it with Update; the
    ''' record id comes from sId, otherwise from a timeid element, otherwise from this instance's
    ''' TimeId.
    ''' </summary>
    Public Function UpdateByXML(sXML As String, Optional sId As String = "") As Integer Implements ITimeBase.UpdateByXML

        Dim sMethod As New StackFrame
        Dim root As XElement
        Dim cpEx As ApiException = mCPEx.Clone
        Dim objTime As New ApiTime
        Dim sTimeId As String = String.Empty
        Dim lRet As Integer = -9
        Dim sDate As String = String.Empty
        Dim sDesc As String = String.Empty
        Dim sRes As String = String.Empty

        Try
            cpEx.SetSource(sMethod)
            sMethod = Nothing
            _Action = Albezo.Base.BusinessBase.CPObjectAction.Edit

            cpEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameter, sXML, "sXML:")
            cpEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameter, sTimeId, "sId:")
            cpEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Trace, "Begin ApiTime.UpdateByXML", "UpdateByXML")

            ' A wrapping root element is removed so the inner element becomes the parsed root:
            ' "<root><time>…</time></root>" is parsed as "<time>…</time>". Because the test is >
            ' 0, a "/root" found at position 0 does not count.
            If sXML.LastIndexOf("/root") > 0 Then
                sXML = sXML.Replace("<root>", String.Empty)
                sXML = sXML.Replace("</root>", String.Empty)
            End If

            root = XElement.Parse(COMUtility.CleanXMLString(sXML))
            ' Id precedence, worked: with sId "" and a timeid child, the child's text is used;
            ' with sId set, any timeid element is ignored; with neither, the TimeId property is
            ' tried next.
            If sId = String.Empty Then
                If Not root.Element("timeid") Is Nothing Then
                    sTimeId = root.Element("timeid").Value
                End If

            Else
                sTimeId = sId
            End If
            If sTimeId.Length = 0 AndAlso Not TimeId Is Nothing AndAlso TimeId.Length <> 0 Then
                sTimeId = TimeId
            End If
            ' Only a non-empty id is validated here; an empty id still goes on to GetById, whose
            ' result decides whether the update proceeds.
            If sTimeId.Length > 0 Then
                If Not IsValidId(sTimeId, True) Then
                    lRet = -7
                    cpEx.SetError(lRet, "The time id is missing or not correct", True)
                End If
            End If


            objTime.CPConnection = mCPCon
            objTime.CPClientCulture = mClientCulture
            ' The current record has to load successfully before anything is applied; a non-zero
            ' result skips the update and is recorded as a retrieval error.
            lRet = objTime.GetById(sTimeId)

            'get data since we will need per validation 
            If lRet = 0 Then
                If Not root Is Nothing And root.HasElements Then
                    ' The resource element is dropped before the XML is applied, so
                    ' SetPropertiesByXML never receives a resource value for this record.
                    Dim xel As XElement = root.Element("resource")
                    If Not xel Is Nothing Then
                        xel.Remove()
                    End If

                    lRet = objTime.SetPropertiesByXML(root.ToString, True)
                    If lRet = 0 Then
                        ' The resolved id is set again after the XML is applied, so a timeid in
                        ' the XML that differs from sId cannot point the Update at another record.
                        objTime.TimeId = sTimeId

                        lRet = objTime.Update()
                    Else
                        cpEx.SetError(lRet, "Error in call to SetPropertiesByXML.")
                    End If

                    If lRet <> 0 Then
                        cpEx.SetError(lRet, "Error updating time: date " & objTime.TimeDate & " description " & objTime.Description, True)
                    Else
                        cpEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Trace, "Successful updating time: date " & objTime.TimeDate & " description " & objTime.Description, "Update Time")
                    End If

                End If
            Else
                cpEx.SetError(lRet, "GetById: Error retrieving time data.", True)
            End If

        Catch ex As Exception
            cpEx.CopyError(ex, True)
        Finally
            ' As in CreateByXML, errors from the loaded child object go in before the clone's, and
            ' both end up in mCPEx.
            mCPEx.CopyError(objTime.mCPEx)
            mCPEx.CopyError(cpEx)
            mCPEx.WriteLogs()
            cpEx.Dispose()

            root = Nothing
            objTime = Nothing

        End Try

        Return lRet

    End Function

    ''' <summary>
    ''' Submits the resource's time for the date range as a new timesheet and maps the outcome: 0 on
    ''' success, -520 to -588 for the listed statuses, the raw status value for others, or
    ''' broken-rule codes when the timesheet cannot be saved.
    ''' </summary>
    Public Function SubmitTimes(sResourceId As String, sTaskId As String, daStartDate As Date, daEndDate As Date) As Integer Implements ITimeBase.SubmitTimes
        Dim iRet As Integer = -1
        Dim cpEx As ApiException = mCPEx.Clone()
        cpEx.SetSource(New StackFrame)

        Dim submitInfo As TimesheetEntity
        Dim timesheet As TimesheetEntity
        Dim errorString As String = String.Empty

        Try
            iRet = -1 'default value

            cpEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameter, sResourceId, "sResourceId: ")
            cpEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameter, sTaskId, "sTaskId: ")
            cpEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameter, daStartDate, "daStartDate: ")
            cpEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameter, daEndDate, "daEndDate: ")

            Me.InitializeGlobalContext()

            ' With And, -7 is returned here only when both ids are invalid; a bad resource id
            ' paired with a valid task id reaches New Guid below, which throws into the Catch and
            ' leaves iRet at -1.
            If Not IsValidId(sResourceId) And Not IsValidId(sTaskId) Then
                iRet = -7
                cpEx.SetError(iRet, "Parameters are missing or incorrect")
                Return iRet
            End If

            'Verify daStartDate is valid date
            If IsNothing(daStartDate) OrElse Not IsDate(daStartDate) Then
                cpEx.SetError(-7, "daStartDate")
                iRet = -7
                Return iRet
            Else
                daStartDate = CDate(daStartDate)
            End If

            'Verify daEndDate is valid date
            If IsNothing(daEndDate) OrElse Not IsDate(daEndDate) Then
                cpEx.SetError(-7, "daEndDate")
                iRet = -7
                Return iRet
            Else
                daEndDate = CDate(daEndDate)
            End If

            'Verify daStartDate is lessthan or equal to the daEndDate
            If daStartDate > daEndDate Then
                ' A start later than the end, for example by one day, is reported as -556 before
                ' any data access.
                cpEx.SetError(-556, "daStartDate")
                iRet = -556
                Return iRet
            Else
                'Modify the enddate to midnight of the enddate
                daEndDate = daEndDate.Date.AddHours(23).AddMinutes(59).AddSeconds(59)
            End If

            ' The connection is checked before the resource lookup and the timesheet save that
            ' follow.
            validateConnection()

            Dim resourceInfo As ResourceInformation
            resourceInfo = ResourceInformation.GetResourceInformation(New Guid(sResourceId), Nothing)

            ' The new timesheet carries only the resource and date-only bounds; saving it performs
            ' the submission, and the ReturnCode on the saved object reports the outcome.
            timesheet = TimesheetEntity.NewTimesheet()

            With timesheet
                .ResourceID = New Guid(sResourceId)
                .StartDate = daStartDate.Date
                .EndDate = daEndDate.Date
                ' In CSLA, IsSavable is false when the object has broken rules, among other
                ' conditions; in that case nothing is saved and the Else branch reports the rules.
                If .IsSavable Then
                    ' CSLA Save returns the saved object, so the status is read from submitInfo
                    ' and not from timesheet.
                    submitInfo = timesheet.Save()

                    ' Each known status becomes a fixed API code, with the message left empty for
                    ' SetError to fill in: for example, TimeMissing gives -520 and
                    ' HardLockBoundaryExceeded gives -588.
                    Select Case submitInfo.ReturnCode

                        Case TimesheetEntity.SubmissionStatus.SubmitSuccess
                            iRet = 0
                            cpEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Trace, "All time entries for the current period have been submitted.", "SubmitTimes")

                        Case TimesheetEntity.SubmissionStatus.TimeMissing
                            iRet = -520
                            cpEx.SetError(iRet, "")

                        Case TimesheetEntity.SubmissionStatus.TimeRejected
                            iRet = -521
                            cpEx.SetError(iRet, "")

                        Case TimesheetEntity.SubmissionStatus.NonTimeRejected
                            iRet = -522
                            cpEx.SetError(iRet, "")

                        Case TimesheetEntity.SubmissionStatus.NonTimeMissing
                            iRet = -523
                            cpEx.SetError(iRet, "")

                        Case TimesheetEntity.SubmissionStatus.NonTimeReservation
                            iRet = -524
                            cpEx.SetError(iRet, "")

                        Case TimesheetEntity.SubmissionStatus.NonTimePaidTimeOff
                            iRet = -525
                            cpEx.SetError(iRet, "")

                        Case TimesheetEntity.SubmissionStatus.InEditMustPostOrReset
                            iRet = -526
                            cpEx.SetError(iRet, "")

                        Case TimesheetEntity.SubmissionStatus.TimeApprovedAndLocked
                            iRet = -530
                            cpEx.SetError(iRet, "")

                        Case TimesheetEntity.SubmissionStatus.HardLockBoundaryExceeded
                            iRet = -588
                            cpEx.SetError(iRet, "")

                        Case Else
                            ' Any other status, including ones added to the enum later, is
                            ' returned as its own numeric value.
                            iRet = CInt(submitInfo.ReturnCode)

                    End Select

                Else
                    ' -9 remains only if no broken rules are listed; otherwise iRet ends as the
                    ' code of the last rule processed, and the summary below is recorded under
                    ' that code.
                    iRet = -9

                    Dim eItem As BrokenRule
                    For Each eItem In .GetAllBrokenRules()

                        ' GetApiErrorCode maps a rule to an API code and fills errorString; -1
                        ' means no mapping, so the rule's own description is recorded in its
                        ' place.
                        iRet = COMUtility.GetApiErrorCode(eItem.RuleName, eItem.Description, errorString)

                        If iRet = -1 Then
                            cpEx.SetError(iRet, eItem.Description)
                        Else
                            cpEx.SetError(iRet, errorString)

                        End If
                    Next
                    ' The final summary repeats the last rule's code, so a caller reading only the
                    ' last error still sees why the submission failed.
                    cpEx.SetError(iRet, "Submit time failed.")

                End If
            End With

        Catch ex As Exception
            cpEx.CopyError(ex, True)
        Finally
            ' Early Returns inside the Try still pass through here, so validation failures are
            ' copied into mCPEx and logged; here the logs are written from the clone.
            mCPEx.CopyError(cpEx)
            cpEx.WriteLogs()
            cpEx = Nothing
        End Try

        Return iRet

    End Function

    ''' <summary>
    ''' Approves (bAction True) or rejects (False) the approvable time in the range for a resource,
    ''' a task or both; returns 0 only when a command ran outside a closed period, otherwise a
    ''' negative code.
    ''' </summary>
    Public Function ApproveRejectTimes(sResourceId As String, sTaskId As String, daStartDate As Date, daEndDate As Date, _
      bAction As Boolean, Optional sReason As String = "") As Integer Implements ITimeBase.ApproveRejectTimes

        Dim cpEx As ApiException = mCPEx.Clone
        cpEx.SetSource(New StackFrame)

        Try
            ' This default of -1 is what the method returns on every path that ends without an
            ' explicit Return: no approvable time, a command inside a closed period, or a caught
            ' exception.
            ApproveRejectTimes = -1

            cpEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameter, sResourceId, "sResourceId: ")
            cpEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameter, sTaskId, "sTaskId: ")
            cpEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameter, daStartDate, "daStartDate: ")
            cpEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameter, daEndDate, "daEndDate: ")
            cpEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameter, bAction, "bAction: ")
            cpEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.Parameter, sReason, "sReason: ")

            Me.InitializeGlobalContext()

            ' At least one id is required; a Nothing id throws on Length, which the Catch turns
            ' into -1.
            If sResourceId.Length = 0 And sTaskId.Length = 0 Then
                cpEx.SetError(-557, "sResourceId or sTaskId")
                Return -557
            End If

            ' An id that is supplied must be valid, while an empty one is allowed as long as the
            ' other id is present.
            If sResourceId.Length > 0 And Not IsValidId(sResourceId) Then
                cpEx.SetError(-7, "sResourceId")
                Return -7
            End If

            If sTaskId.Length > 0 And Not IsValidId(sTaskId) Then
                cpEx.SetError(-7, "sTaskId")
                Return -7
            End If

            'validate the start date param 
            If IsNothing(daStartDate) OrElse Not IsDate(daStartDate) Then
                cpEx.SetError(-7, "daStartDate")
                Return -7
            Else
                daStartDate = CDate(daStartDate)
            End If

            'validate the end date param 
            If IsNothing(daEndDate) OrElse Not IsDate(daEndDate) Then
                cpEx.SetError(-7, "daEndDate")
                Return -7
            Else
                daEndDate = CDate(daEndDate)
            End If

            If daStartDate > daEndDate Then
                cpEx.SetError(-556, "daStartDate")
                Return -556
            End If

            ' In VB, CInt(False) is 0 and CInt(True) is -1, so this is the reject case; Trim makes
            ' a reason of "   " count as blank and gives -527.
            If CInt(bAction) = 0 And Trim(sReason).Length = 0 Then
                cpEx.SetError(-527, "sReason")
                Return -527
            End If

            validateConnection()
            Dim sAction As String
            Dim sXml As String
            Dim command As TimeApprovalCommand

            ' bPPP starts True and is cleared only for approvals when the user lacks the "PPP"
            ' feature; rejections always pass True.
            Dim bPPP As Boolean = True
            If CInt(bAction) = 0 Then
                sAction = "r"
            Else
                sAction = "a"
            End If

            If sAction.Equals("a") And Not CPFeatures.CheckFeature(mCPCon.AlbezoUserId, "PPP") Then
                bPPP = False
            End If

            ' GetApprovableTimesXml gathers the matching records as XML; an empty string means
            ' nothing to act on, and the method falls through to return -1.
            sXml = GetApprovableTimesXml(sResourceId, sTaskId, daStartDate, daEndDate, bPPP)

            If Not sXml = String.Empty Then

                ' An approval is sent with the action code "x", not "a", while a rejection passes
                ' sReason in its place.
                If sAction.Equals("a") Then
                    sAction = "x"
                    command = TimeApprovalCommand.ApproveTimeRecords(New Guid(mCPCon.AlbezoUserId), sXml, sAction)
                ElseIf sAction.Equals("r") Then
                    command = TimeApprovalCommand.RejectTimeRecords(New Guid(mCPCon.AlbezoUserId), sXml, sReason)
                End If

                ' A command marked inClosePeriod does not produce 0, so the caller gets the
                ' default -1.
                If Not command.inClosePeriod Then
                    Return 0
                End If

            End If

        Catch ex As Exception
            ApproveRejectTimes = -1
            cpEx.CopyError(ex, True)
        Finally
            ' mCPEx is pointed at the clone itself rather than receiving a copy of its errors;
            ' setting cpEx to Nothing afterwards only clears the local variable, so mCPEx keeps
            ' the object.
            mCPEx = cpEx
            cpEx.WriteLogs()
            cpEx = Nothing
        End Try

    End Function

#End Region
End Class
