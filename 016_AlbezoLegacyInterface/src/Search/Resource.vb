' Works out how many hours a resource is booked within a date range, for COM callers.
' SearchCalendar reads the resource's availability entries that have no project, clips each entry
' to the requested window and turns it into a count of days. The hours per day come from
' GetHourPerDay and the working days from NumberOfWorkDay; both call stored procedures.
' SearchCalendar returns that day total converted back to hours. SearchTask hands the task side
' entirely to the SearchTask stored procedure. Both helpers and SearchTask read their result from
' objRes(0)(1) after COMUtils.MainExecuteSPParams fills it.
Imports ADODB
Imports System.DateTime
Imports System.Runtime.InteropServices


Namespace Search
<Guid("3a211141-7d3e-4833-a391-dac446aec03f"), ClassInterface(ClassInterfaceType.AutoDual)> _
<ComVisible(True)> _
<ProgId("CPSearch.Resource")> _
Public Class Resource
    Inherits LegacyInterface.Executor
    Const msOBJECT_NAME As String = "Albezo.Search.Resource"
    Dim msCategoryPart, msSkillPart, msCompetencyPart As String
    ''' <summary>
    ''' This function returns Allocated hours for this resource during specified timeframe.
    ''' </summary>
    ''' <param name="dtSearchFrom">Search start date</param>
    ''' <param name="dtSearchTo">Search end date</param>
    ''' <param name="bFlexibleTime">If true, only non-flexible bookings are counted</param>
    ''' <param name="sResourceId">Resource Id</param>
    ''' <returns>Allocation hours.</returns>
    Public Function SearchCalendar(ByVal dtSearchFrom As DateTime, ByVal dtSearchTo As DateTime, ByVal bFlexibleTime As Boolean, _
                        ByVal sResourceId As String, ByVal bIncludeWeekends As Boolean) As Double
        Dim sSQLStatement, sWhereClause As String, oRes As ADODB.Recordset
        Dim dTotalDay, dHourPerDay As Double

        On Error GoTo OnError

        ' The day total starts at zero, so a window with no matching entries yields 0 hours.
        dTotalDay = 0
        dHourPerDay = GetHourPerDay(sResourceId)
        ' Without hours per day nothing can be converted, so 0 is returned as on any failure.
        If dHourPerDay = 0 Then Exit Function

        If bFlexibleTime Then 'If flexibletime, only fully hard booked time is not available.
            sWhereClause = "AND Flexible = 0 "
        End If

        ' The three OR'd tests pick entries that start inside the window, end inside it, or span
        ' it completely. The ? markers are bound in order to P1..P7, which is why the from and to
        ' dates appear three times.
        sSQLStatement = "select  * " & _
                        "from ResourceAvailability ra WITH (NOLOCK) " & _
                        " Where ProjectId Is Null " & _
                        "AND ResourceId = ? " & _
                        sWhereClause & _
                        "AND (rA.ResourceAvailabilitydate BETWEEN ? AND ? " & _
                        "OR rA.enddate BETWEEN ? AND ? " & _
                        "OR ra.ResourceAvailabilitydate < ? AND enddate > ?)"

        oRes = COMUtils.MainExecute("", msConnectionString, True, sSQLStatement, _
                                              New Object() {New Object() { _
                                              New Object() {"P1", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, COMUtils.VB2SQLString(sResourceId)}, _
                                              New Object() {"P2", ADODB.DataTypeEnum.adDBTimeStamp, ADODB.ParameterDirectionEnum.adParamInput, Nothing, dtSearchFrom}, _
                                              New Object() {"P3", ADODB.DataTypeEnum.adDBTimeStamp, ADODB.ParameterDirectionEnum.adParamInput, Nothing, dtSearchTo}, _
                                              New Object() {"P4", ADODB.DataTypeEnum.adDBTimeStamp, ADODB.ParameterDirectionEnum.adParamInput, Nothing, dtSearchFrom}, _
                                              New Object() {"P5", ADODB.DataTypeEnum.adDBTimeStamp, ADODB.ParameterDirectionEnum.adParamInput, Nothing, dtSearchTo}, _
                                              New Object() {"P6", ADODB.DataTypeEnum.adDBTimeStamp, ADODB.ParameterDirectionEnum.adParamInput, Nothing, dtSearchFrom}, _
                                              New Object() {"P7", ADODB.DataTypeEnum.adDBTimeStamp, ADODB.ParameterDirectionEnum.adParamInput, Nothing, dtSearchTo} _
                                                  }})


        If Not oRes.EOF Then

            Dim dtStartDate, dtEndDate As DateTime
            Dim iNumberOfDay As Integer

            With oRes
                Do Until .EOF
                    ' Compare the date from the database with the local date time.
                    If dtSearchFrom >= .Fields("ResourceAvailabilityDate").Value Then
                        ' The start is clipped to the later of window start and entry start; an
                        ' entry from the 1st to the 10th in a window from the 5th to the 20th
                        ' starts on the 5th.
                        dtStartDate = dtSearchFrom
                    Else
                        dtStartDate = .Fields("ResourceAvailabilityDate").Value
                    End If

                    ' The end is clipped to the earlier of the two, so the same example ends on
                    ' the 10th.
                    If dtSearchTo >= .Fields("EndDate").Value Then
                        dtEndDate = .Fields("EndDate").Value
                    Else
                        dtEndDate = dtSearchTo
                    End If

                    ' NumberOfWorkDay returns 0 when its own call fails, so such an entry then
                    ' contributes nothing unless its times are missing.
                    iNumberOfDay = NumberOfWorkDay("", dtStartDate, dtEndDate, sResourceId, bIncludeWeekends)

                    ' A full-day entry counts every working day of its clipped span.
                    If .Fields("FullDay").Value Then
                        dTotalDay = dTotalDay + iNumberOfDay
                    Else
                        ' A partial entry without both times counts as half a day, however many
                        ' working days it covers.
                        If IsDBNull(.Fields("StartTime").Value) Or IsDBNull(.Fields("EndTime").Value) Then
                            dTotalDay = dTotalDay + 0.5
                        Else
                            ' Hours of the entry divided by hours per day, times working days.
                            ' Example: 09:00 to 13:00 is 240 minutes, or 4 hours; with 8 hours per
                            ' day that is 0.5, and over 3 working days it adds 1.5.
                            dTotalDay = dTotalDay + DateDiff(DateInterval.Minute, .Fields("StartTime").Value, .Fields("EndTime").Value) / 60 / dHourPerDay * iNumberOfDay
                        End If
                    End If
                    .MoveNext()

                Loop
            End With

        End If
        ' Days are turned back into hours; 1.5 days at 8 hours per day returns 12.
        SearchCalendar = dTotalDay * dHourPerDay
        oRes.Close() : oRes = Nothing
        Exit Function
OnError:
        COMUtils.RaiseErrorToEventLog(True)
        ' The recordset is closed only when it is still open, and the method then reports 0 hours.
        If Not (oRes Is Nothing) Then
            If oRes.State = ADODB.ObjectStateEnum.adStateOpen Then
                oRes.Close()
            End If
            oRes = Nothing
        End If
        SearchCalendar = 0
    End Function
    ''' <summary>
    ''' Runs the GetHourPerDay procedure with the resource GUID and a double output parameter. It
    ''' returns 0 when the call or the conversion fails.
    ''' </summary>
    Private Function GetHourPerDay(ByVal sResourceId As String) As Double
        Dim objParams As Object() = New Object(1) {}
        Dim objRes As Object = Nothing
        On Error GoTo OnError

        ' This preset is what the error path returns, and a 0 makes SearchCalendar stop early.
        GetHourPerDay = 0

        objParams(0) = New Object() {"P1", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, COMUtils.VB2SQLString(sResourceId)}
        objParams(1) = New Object() {"P2", ADODB.DataTypeEnum.adDouble, ADODB.ParameterDirectionEnum.adParamOutput}

        COMUtils.MainExecuteSPParams(msConnectionString, msConnectionString, True, "GetHourPerDay", objRes, New Object() {objParams})

        GetHourPerDay = CDbl(objRes(0)(1))
        Exit Function
OnError:
        COMUtils.RaiseErrorToEventLog(True)
    End Function

    ''' <summary>
    ''' Returns the hours computed entirely by the SearchTask procedure. This method has no On Error
    ''' handler, so a failed call reaches the caller rather than turning into 0.
    ''' </summary>
    Public Function SearchTask(ByVal dtSearchFrom As DateTime, ByVal dtSearchTo As DateTime, ByVal sResourceId As String, _
                            ByVal sProjStats As String, ByVal bIncludeWeekends As Boolean, _
                            Optional ByVal sTaskId As Object = Nothing, Optional bIgnoreSoftBooked As Boolean = False) As Double
        Dim objParams As Object() = New Object(7) {}
        Dim objRes As Object = Nothing
        Dim sNullSqlTaskId As Object
        ' Leaving the task id out sends a database NULL for tid instead of a GUID.
        If IsNothing(sTaskId) Then
            sNullSqlTaskId = DBNull.Value
        Else
            sNullSqlTaskId = sTaskId
        End If
        objParams(0) = New Object() {"d1", DataTypeEnum.adDBTimeStamp, ParameterDirectionEnum.adParamInput, 0, dtSearchFrom}
        objParams(1) = New Object() {"d2", DataTypeEnum.adDBTimeStamp, ParameterDirectionEnum.adParamInput, 0, dtSearchTo}
        objParams(2) = New Object() {"rid", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, COMUtils.VB2SQLString(sResourceId)}
        ' Project statuses are sent without VB2SQLString, sized to the string's own length.
        objParams(3) = New Object() {"st", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, Len(sProjStats), sProjStats}
        objParams(4) = New Object() {"B", DataTypeEnum.adBoolean, ParameterDirectionEnum.adParamInput, 0, bIncludeWeekends}
        objParams(5) = New Object() {"tid", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, 0, sNullSqlTaskId}
        objParams(6) = New Object() {"our", DataTypeEnum.adDouble, ParameterDirectionEnum.adParamOutput}
        objParams(7) = New Object() {"IgnoreSoftBooked", DataTypeEnum.adBoolean, ParameterDirectionEnum.adParamInput, 0, bIgnoreSoftBooked}
        COMUtils.MainExecuteSPParams(msConnectionString, msConnectionString, True, "SearchTask", objRes, New Object() {objParams})

        SearchTask = CDbl(objRes(0)(1))
    End Function
    ''' <summary>
    ''' Runs GetNumberOfWorkDay for the resource, the clipped dates and the weekend flag, and
    ''' returns that procedure's count of working days.
    ''' </summary>
    Private Function NumberOfWorkDay(ByVal oDBConnection As Object, ByVal dtStartDate As Date, _
                            ByVal dtEndDate As Date, ByVal sResourceId As String, _
                            ByVal bIncludeWeekends As Boolean) As Integer
        Dim objParams As Object() = New Object(4) {}
        Dim objRes As Object = Nothing
        On Error GoTo OnError
        ' This preset is returned when the procedure fails.
        NumberOfWorkDay = 0

        objParams(0) = New Object() {"P1", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, COMUtils.VB2SQLString(sResourceId)}
        objParams(1) = New Object() {"P2", ADODB.DataTypeEnum.adDBTimeStamp, ADODB.ParameterDirectionEnum.adParamInput, Nothing, dtStartDate}
        objParams(2) = New Object() {"P3", ADODB.DataTypeEnum.adDBTimeStamp, ADODB.ParameterDirectionEnum.adParamInput, Nothing, dtEndDate}
        objParams(3) = New Object() {"P4", ADODB.DataTypeEnum.adBoolean, ADODB.ParameterDirectionEnum.adParamInput, Nothing, bIncludeWeekends}
        objParams(4) = New Object() {"P2", ADODB.DataTypeEnum.adBigInt, ADODB.ParameterDirectionEnum.adParamOutput}

        COMUtils.MainExecuteSPParams("", msConnectionString, True, "GetNumberOfWorkDay", objRes, New Object() {objParams})

        ' CInt raises an error for a count outside the Integer range, and that error leads to the
        ' 0 return.
        NumberOfWorkDay = CInt(objRes(0)(1))
        Exit Function
OnError:
        COMUtils.RaiseErrorToEventLog(True)
    End Function
End Class
End Namespace
