Option Strict Off
Option Explicit On

Imports ADODB

''' <summary>
''' Reads calendar availability and tasks through stored procedures, and rebuilds a user's resource
''' availability filter.
''' </summary>
<System.Runtime.InteropServices.ProgId("MinoTix.AvailabilityForCalendar")>
<System.Runtime.InteropServices.Guid("2dd18707-ff31-464a-8679-831a830ce141")>
<System.Runtime.InteropServices.ComVisible(True)>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
Public Class AvailabilityForCalendar
    Inherits Executor
    Private Const msOBJECT_NAME As String = "Albezo.MinoTix.AvailabilityForCalendar"

    ''' <summary>
    ''' On a trapped error the handler logs first and then returns Nothing.
    ''' </summary>
    Public Function GetAllDayAvailability(ByVal oDBConnection As Object, ByVal sResourceId As String, ByVal vSelDate As Object, ByVal iFullday As Short) As Recordset
        ' Purpose   : Return the recordset of one Resource Id
        '
        ' Returns   : Recordset of the all day availability
        '
        ' Inputs    : oDBConnection - the database connection
        '             sResourceId   - the Resource Id
        '             vSelDate      - the selected date
        '             Fullday       - the value 1 for full day and 0 for half day
        '
        '
        ' Assumes   : None

        On Error GoTo ErrHandler

        Dim lavPars(2) As Object

        lavPars(0) = New Object() {"ResourceId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, COMUtils.VB2SQLString(sResourceId)}
        lavPars(1) = New Object() {"SelDate", DataTypeEnum.adDBTimeStamp, ParameterDirectionEnum.adParamInput, Nothing, vSelDate}
        lavPars(2) = New Object() {"Fullday", DataTypeEnum.adInteger, ParameterDirectionEnum.adParamInput, Nothing, iFullday}
        GetAllDayAvailability = MainExecuteSP(oDBConnection, msConnectionString, True, "GetAllDayAvailability", New Object() {lavPars})

        Exit Function
ErrHandler:
        RaiseErrorToEventLog(True)
        GetAllDayAvailability = Nothing
    End Function

    Public Function GetTasksForCalendar(ByVal oDBConnection As Object, ByVal sResourceId As String, ByVal vStartDate As Object, ByVal bAllMonth As Boolean) As Recordset
        ' Purpose   : Return the recordset of tasks based on date and resource 
        '
        ' Returns   : Recordset of the matching tasks
        '
        ' Inputs    : oDBConnection - the database connection
        '             sResourceId   - the Resource
        '             vStartDate  - the start Date
        '             bAllMonth   - True for full month and False for full week
        '
        '
        ' Assumes   : None
        Dim lavPars(2) As Object

        On Error GoTo ErrHandler

        lavPars(0) = New Object() {"ResourceId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, COMUtils.VB2SQLString(sResourceId)}
        lavPars(1) = New Object() {"StartDate", DataTypeEnum.adDBTimeStamp, ParameterDirectionEnum.adParamInput, Nothing, vStartDate}
        lavPars(2) = New Object() {"AllMonth", DataTypeEnum.adBoolean, ParameterDirectionEnum.adParamInput, Nothing, bAllMonth}

        GetTasksForCalendar = MainExecuteSP(oDBConnection, msConnectionString, True, "GetTasksForCalendar", New Object() {lavPars})

        Exit Function
ErrHandler:
        RaiseErrorToEventLog(True)
        GetTasksForCalendar = Nothing
    End Function

    ''' <summary>
    ''' Replaces the user's filter rows by deleting them all, then inserting one row per current
    ''' workgroup membership of each listed resource. Returns 1 on success and 0 for a blank user or
    ''' a trapped error, not a row count.
    ''' </summary>
    Public Function AddResourceAvailFilter(ByVal oDBConnection As Object, ByVal sUserId As String, ByVal sStrResourceId As String, ByVal sParentWorkgroupId As String) As Integer
        ' Purpose   :   ADD resources to the ResourceAvailiFilter table
        '
        ' Returns   :   integer - the number of inserted rows
        '
        ' Inputs    :   oDBConnection - the database connection
        '               sUserId  - the UserId
        '               sStrResourceId   - array of Resource Ids
        '               sParentWorkgroupId   - the ID of the parent workgroup
        '
        ' Assumes   :   Resources specified exist and are not deleted

        Dim lrsTemp As Recordset
        Dim lvPars(1) As Object
        Dim lvRPars() As Object = Nothing
        Dim lvAllPars As Object = Nothing
        Dim lstrSQL As String
        Dim loTransHelper As TransactionHelper
        Dim liLIndex As Integer
        Dim liLogParameterCount As Integer
        Dim lstrTemp As String

        ' Every later call goes through the helper so the delete and the insert share one
        ' transaction. These lines run before On Error is set, so a failure here bypasses
        ' ErrHandler.
        loTransHelper = New TransactionHelper(oDBConnection, msConnectionString)
        oDBConnection = loTransHelper

        On Error GoTo ErrHandler

        AddResourceAvailFilter = 1
        ' A blank user returns 0 before any transaction is started.
        If Len(Trim(sUserId)) = 0 Then
            AddResourceAvailFilter = 0
            Exit Function
        End If

        ' The transaction opens before the delete so the delete and the insert commit or roll back
        ' together.
        loTransHelper.StartTransactionIfNotStarted()

        ' The insert runs only when the delete reports nonzero; the delete's own error handler
        ' returns 0.
        If CShort(DeleteResourceAvailFilter(loTransHelper, sUserId)) Then
            ' The INSERT has no column list, so the table's columns must be in the order user id,
            ' workgroup id, resource id, parent workgroup id. DISTINCT drops duplicate workgroup
            ' and resource pairs from the joins.
            Dim lSqlString As String = "INSERT INTO ResourceAvailabilityFilter " & _
                                       " SELECT DISTINCT ?, w.WorkgroupId, r.ResourceId, ? " & _
                                       " FROM Workgroup w  WITH (NOLOCK) INNER JOIN WorkgroupMember wm " & _
                                       " WITH (NOLOCK) " & _
                                       " ON w.WorkgroupId = wm.WorkgroupId AND w.Deleted = 0 AND wm.Historical = 0 INNER JOIN Resources r " & _
                                       " WITH (NOLOCK) ON wm.ResourceId = r.ResourceId AND r.Deleted = 0 " & _
                                       " WHERE "

            lSqlString &= returnSqlQuery("r.ResourceId", sStrResourceId, lvRPars)

            lvPars(0) = New Object() {"UserId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, VB2SQLString(sUserId)}
            lvPars(1) = New Object() {"ParentWorkgroupId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, VB2SQLString(sParentWorkgroupId)}
            ' Positional order: the two SELECT-list parameters come first, then the id-list chunks
            ' in the order their CHARINDEX terms appear.
            lvAllPars = AppendArrays(lvPars, lvRPars)
            loTransHelper.StartTransactionIfNotStarted()
            MainExecute(oDBConnection, msConnectionString, True, lSqlString, New Object() {lvAllPars})
        Else
            AddResourceAvailFilter = 0
            loTransHelper.AbortTransactionIfActive()
            Exit Function
        End If

        ' Commits here, while ErrHandler aborts instead.
        loTransHelper.CompleteTransactionIfActive()

        Exit Function
ErrHandler:
        AddResourceAvailFilter = 0
        loTransHelper.AbortTransactionIfActive()

        RaiseErrorToEventLog(True)
    End Function

    Public Function DeleteResourceAvailFilter(ByVal oDBConnection As Object, ByVal sUserId As String) As Integer
        ' Purpose   : Delete resources from the ResourceAvailiFilter table
        '
        ' Returns   : integer the number of records deleted for the given user Id.
        '
        ' Inputs    : oDBConnection   - the database connection
        '             sUserId         - the user Id
        Dim lvPars(0) As Object
        Dim lstrSQL As String


        On Error GoTo ErrHandler

        ' Returns 1 on success and 0 for a blank user or a trapped error, not a count of deleted
        ' rows.
        DeleteResourceAvailFilter = 1
        If Len(Trim(sUserId)) = 0 Then
            DeleteResourceAvailFilter = 0
            Exit Function
        End If

        lstrSQL = "DELETE FROM ResourceAvailabilityFilter WHERE UserId = ?"

        lvPars(0) = New Object() {"UserId", DataTypeEnum.adGUID, ParameterDirectionEnum.adParamInput, Nothing, VB2SQLString(sUserId)}
        MainExecute(oDBConnection, msConnectionString, True, lstrSQL, New Object() {lvPars})

        Exit Function
ErrHandler:
        DeleteResourceAvailFilter = 0
        RaiseErrorToEventLog(True)
    End Function
    ' Purpose   : Returns the SQL statement
    '
    ' Returns   : String
    '
    ' Inputs    :   sField  - the selected field
    '               sTmpId  - the Ids
    '               ParaArray array of the parameter
    ' Assumes   : None
    Private Function returnSqlQuery(ByVal sField As String, ByVal sTmpId As String, ByRef ParaArray As Object) As String
        Dim liCount As Short
        Dim lstrTemp As String
        Dim liIndex As Short
        Dim lavPars(-1) As Object

        Dim lstrTmpPara As String = String.Empty
        Dim i As Short = 0
        ReDim Preserve lavPars(i)
        ' Turns a comma-separated id list into ORed CHARINDEX terms, one per chunk, and returns
        ' the chunk parameters through ParaArray in the same order. A 9000-character list whose
        ' last comma before position 8000 is at 7999 gives a 7998-character p0 and a
        ' 1001-character p1.
        Do
            ' 8000 is the longest non-MAX varchar length in SQL Server.
            If Len(sTmpId) > 8000 Then
                'MORE IDS THAN WE CAN INCLUDE IN ONE CHARINDEX STATEMENT SO BUffER
                liCount = InStrRev(sTmpId, ",", 8000)
                ' Splitting at the comma and dropping it keeps any id from being cut across
                ' chunks. With no comma in the first 8000 characters, the whole rest goes into one
                ' chunk however long it is.
                If liCount > 0 Then
                    lstrTemp = Left(sTmpId, liCount - 1)
                    sTmpId = Right(sTmpId, Len(sTmpId) - liCount)
                Else
                    lstrTemp = sTmpId
                    sTmpId = ""
                End If
            Else
                ' An empty list still yields one term and one empty parameter.
                lstrTemp = sTmpId
                sTmpId = ""
            End If
            ' The field is cast to VARCHAR(38), which holds GUID text, and matched as a substring
            ' of the chunk.
            lstrTmpPara = lstrTmpPara & " (CHARINDEX(CAST(" & sField & " AS VARCHAR(38)), ?) > 0) Or "

            ReDim Preserve lavPars(i)
            lavPars(i) = New Object() {"p" & CStr(i), DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, Len(lstrTemp), lstrTemp}
            i = i + 1
        Loop While Len(sTmpId) > 0

        ParaArray = lavPars
        ' Cutting the last three characters removes the trailing Or.
        returnSqlQuery = "(" & Left(lstrTmpPara, Len(lstrTmpPara) - 3) & ") "
    End Function

    ''' <summary>
    ''' Array1's items come before Array2's, and the result feeds positional parameters.
    ''' </summary>
    Private Function AppendArrays(ByRef Array1 As Object(), ByRef Array2 As Object()) As Object
        Dim listOfObjects As New Generic.List(Of Object)
        listOfObjects.AddRange(Array1)
        listOfObjects.AddRange(Array2)
        Return listOfObjects.ToArray()
    End Function

End Class
