' Gives COM clients helpers for a planning interface. PlanningInDays reads day-conversion factors
' and working-day counts from the database, and converts effort amounts between hour (H), day (D)
' and FTE (F) units in memory. Feature classifies the requesting browser from the user agent, a
' configured tablet list and a forceTablet cookie, and forwards resource feature checks to
' FeatureCache. Each lookup builds SQL with ? placeholders and one descriptor per placeholder,
' runs it through the inherited MainExecute, and reads only the first row. The conversion
' functions take the factor and the working-day count as arguments, so they depend on the lookups
' only through values the caller passes in.
Imports System.Data.SqlClient
Imports ADODB
Imports System.Security.Cryptography
Imports System.Collections.Generic
Imports System.Web
Imports System.Runtime.InteropServices
Imports System.EnterpriseServices

Namespace Utility

#Region "Additional Interfaces"

''' <summary>
''' AutoDual exposes the public members to COM for both early and late binding, under the fixed GUID
''' and ProgId that clients use to create the object.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual)> _
<ComVisible(True)> _
<Guid("90AED6DD-B4AA-42BC-B0E4-D3C3E3301396")> _
<ProgId("CPUtility.PlanningInDays")> _
Public Class PlanningInDays
    Inherits Executor

    Private Const msOBJECT_NAME As String = "Albezo.Utility.PlanningInDays"

    ' ###ModelId=43C7243F038C
    Public Function GetConversionToDay(ByRef oDBConnection As Object, _
                                      ByVal sEntityId As String) As Decimal

        ' ###ModelId=43C7243F039A
        Dim oADOCommand(0) As Object
        Dim rsTemp As ADODB.Recordset
        Dim sSQL As String = String.Empty
        Dim dRet As Decimal = 0

        On Error GoTo ErrorHandler
        ' An empty entity id returns 0 without any database call.
        If Len(sEntityId) = 0 Then
            GetConversionToDay = 0
            Exit Function
        End If

        sSQL = "SELECT ConversionToDay FROM  dbo.FT_GetConversionToDay() where EntityId = ?"
        ' Descriptor layout is name, ADO type, direction, size and value; size is left as Nothing
        ' for GUIDs. The ? placeholders are filled in array order.
        oADOCommand(0) = New Object() { _
                         "EntityId", ADODB.DataTypeEnum.adGUID, _
                         ADODB.ParameterDirectionEnum.adParamInput, _
                         Nothing, sEntityId}

        ' The descriptor array is wrapped in one more Object array before it goes to MainExecute,
        ' along with the caller's connection and msConnectionString.
        rsTemp = MainExecute(oDBConnection, msConnectionString, True, sSQL, New Object() {oADOCommand})

        If Not rsTemp.EOF Then
            ' A NULL or non-numeric value leaves the result at 0 rather than raising an error.
            If IsNumeric(rsTemp.Fields("ConversionToDay").Value) Then
                dRet = rsTemp.Fields("ConversionToDay").Value
            End If
        End If

        rsTemp.Close()
        rsTemp = Nothing

        GetConversionToDay = dRet
        Exit Function

' dRet is never assigned to the function name on this path, so after logging the caller receives
' the Decimal default 0.
ErrorHandler:
        Call RaiseErrorToEventLog(True)
        If Not rsTemp Is Nothing Then
            If rsTemp.State = ADODB.ObjectStateEnum.adStateOpen Then
                rsTemp.Close()
            End If
            rsTemp = Nothing
        End If
        Exit Function

    End Function

    ' ###ModelId=43C7243F048E
    Public Function GetEntityConversionToDay(ByRef oDBConnection As Object, _
                                      ByVal entityType As String, _
                                      ByVal entityId As String, _
                                      ByVal resourceId As String) As Decimal

        ' ###ModelId=43C7243F049C
        Dim oADOCommand(1) As Object
        Dim rsData As ADODB.Recordset
        Dim sSQL As String = String.Empty
        Dim ret As Decimal = 0

        On Error GoTo ErrorHandler

        ' Only entity type "TSA" with both ids present builds a query. Any other type or an empty
        ' id leaves sSQL empty, so 0 comes back with no database call.
        Select Case entityType
            Case "TSA"
                If entityId.Length > 0 AndAlso resourceId.Length > 0 Then
                    ' ISNULL turns a NULL factor into 0, so the CDec below always gets a number.
                    ' Deleted=0 skips removed assignments.
                    sSQL = "SELECT ISNULL(ConversionToDay, 0) AS ConversionToDay " & _
                                        "FROM TaskAssignment WITH (NOLOCK) " & _
                                        "WHERE TaskId=? AND ResourceId=? AND Deleted=0"

                    oADOCommand(0) = New Object() { _
                                     "TaskId", ADODB.DataTypeEnum.adGUID, _
                                     ADODB.ParameterDirectionEnum.adParamInput, _
                                     Nothing, entityId}
                    ' The descriptor order must match the placeholder order: TaskId first, then
                    ' ResourceId.
                    oADOCommand(1) = New Object() { _
                                     "ResourceId", ADODB.DataTypeEnum.adGUID, _
                                     ADODB.ParameterDirectionEnum.adParamInput, _
                                     Nothing, resourceId}
                End If
        End Select

        If sSQL.Length > 0 Then
            rsData = MainExecute(oDBConnection, msConnectionString, True, sSQL, New Object() {oADOCommand})

            If Not rsData.EOF Then
                ret = CDec(rsData.Fields("ConversionToDay").Value)
            End If
            rsData.Close()
            rsData = Nothing
        End If

        ' Returning here keeps the success path out of the error cleanup below.
        Return ret

ErrorHandler:
        Call RaiseErrorToEventLog(True)
        If Not rsData Is Nothing Then
            If rsData.State = ADODB.ObjectStateEnum.adStateOpen Then
                rsData.Close()
            End If
            rsData = Nothing
        End If
        Exit Function

    End Function


    ' ###ModelId=43C7243E0249
    ' ###ModelId=43C7243F00B3
    Public Function UserUnitType(ByRef oDBConnection As Object, _
                             ByVal sResourceId As String, _
                             ByVal sEntityCode As String) As String

        ' ###ModelId=43C7243F00C1
        Dim oADOCommand(1) As Object
        Dim rTemp As ADODB.Recordset
        Dim sSQL As String = String.Empty
        Dim sType As String = String.Empty


        On Error GoTo ErrorHandler
        ' Empty inputs return Nothing. A query that yields no row or NULL returns an empty string
        ' instead, so callers may see either.
        If Len(sResourceId) = 0 OrElse Len(sEntityCode) = 0 Then
            Return Nothing
        End If

        sSQL = "SELECT dbo.F_GetEntityUnitUsedByResource(?, ?) 'UnitType' "
        oADOCommand(0) = New Object() { _
                         "ResourceId", ADODB.DataTypeEnum.adGUID, _
                         ADODB.ParameterDirectionEnum.adParamInput, _
                         Nothing, sResourceId}
        ' The entity code is sent as varchar with size 3, so a longer code may not reach the query
        ' intact.
        oADOCommand(1) = New Object() { _
                         "EntityCode", ADODB.DataTypeEnum.adVarChar, _
                         ADODB.ParameterDirectionEnum.adParamInput, _
                         3, sEntityCode}

        rTemp = MainExecute(oDBConnection, msConnectionString, True, sSQL, New Object() {oADOCommand})

        If Not rTemp.EOF Then
            ' The DBNull guard keeps ToString from turning a NULL into a value; sType stays empty
            ' instead.
            If Not IsDBNull(rTemp.Fields("UnitType").Value) Then
                sType = rTemp.Fields("UnitType").Value.ToString
            End If
        End If

        rTemp.Close()
        rTemp = Nothing

        UserUnitType = sType
        Exit Function

ErrorHandler:
        Call RaiseErrorToEventLog(True)
        If Not rTemp Is Nothing Then
            If rTemp.State = ADODB.ObjectStateEnum.adStateOpen Then
                rTemp.Close()
            End If
            rTemp = Nothing
        End If
        Exit Function

    End Function

    ' ###ModelId=43C7243F00CC
    Public Function UserUnitContent(ByVal unitType As String, _
                                    ByVal hoursPageContent As String, _
                                    ByVal daysPageContent As String, _
                                    ByVal ftePageContent As String) As String

        ' ###ModelId=43C7243F00C2
        'hoursPageContent will only allow for hours type
        'daysPageContent only allow for Day type
        'ftePagecontent only allow for FTE options

        UserUnitContent = String.Empty

        ' The match ignores case through UCase. An empty or unrecognised unit type returns an
        ' empty string, not any of the three contents.
        If Len(unitType) > 0 Then
            Select Case UCase(unitType)
                Case "H"        'only return hours content
                    UserUnitContent = hoursPageContent

                Case "D"        'only return days content
                    UserUnitContent = daysPageContent

                Case "F"        'only return FTE content
                    UserUnitContent = ftePageContent

            End Select
        End If
    End Function

    ' ###ModelId=43C7243F00FB
    Public Function GetNumberofWorkingDay(ByRef oDBConnection As Object, _
                                          ByVal sEntityId As String, _
                                          ByVal dStartDate As Date, _
                                          ByVal dEndDate As Date) As Long

        ' ###ModelId=43C7243F0109
        Dim oADOCommand(2) As Object
        Dim rTemp As ADODB.Recordset
        Dim sSQL As String = String.Empty
        Dim dRet As Long = 0

        On Error GoTo ErrorHandler
        If Len(sEntityId) = 0 Then
            Return 0
        End If

        ' The last two arguments to the database function are fixed at 0. Only the entity and the
        ' two dates come from the caller.
        sSQL = "SELECT dbo.F_GetNumberOfWorkDay(?, ?, ?, 0, 0) as NumDays "
        oADOCommand(0) = New Object() { _
                         "EntityId", ADODB.DataTypeEnum.adGUID, _
                          ADODB.ParameterDirectionEnum.adParamInput, _
                         Nothing, sEntityId}
        ' Both dates go in as adDate with size 0, taken from the Date parameters as they are.
        oADOCommand(1) = New Object() { _
                         "StartDate", ADODB.DataTypeEnum.adDate, _
                         ADODB.ParameterDirectionEnum.adParamInput, _
                         0, dStartDate}
        oADOCommand(2) = New Object() { _
                         "EndDate", ADODB.DataTypeEnum.adDate, _
                         ADODB.ParameterDirectionEnum.adParamInput, _
                         0, dEndDate}

        rTemp = MainExecute(oDBConnection, msConnectionString, True, sSQL, New Object() {oADOCommand})

        If Not rTemp.EOF Then
            If IsNumeric(rTemp.Fields("NumDays").Value) Then
                ' A non-numeric or NULL count leaves the result at 0.
                dRet = CInt(rTemp.Fields("NumDays").Value)
            End If
        End If

        rTemp.Close()
        rTemp = Nothing

        GetNumberofWorkingDay = dRet
        Exit Function

ErrorHandler:
        Call RaiseErrorToEventLog(True)
        If Not rTemp Is Nothing Then
            If rTemp.State = ADODB.ObjectStateEnum.adStateOpen Then
                rTemp.Close()
            End If
            rTemp = Nothing
        End If
        Exit Function

    End Function


    ' ###ModelId=43C7243F0187
    Public Function ConvertToHours(ByVal dAmount As Decimal, _
                                   ByVal sType As String, _
                                   ByVal dConversionToDay As Decimal, _
                                   ByVal dNumberofWorkingDay As Long) As Decimal

        ' ###ModelId=43C7243F0195
        ConvertToHours = 0

        ' An empty type returns 0. Example with factor 7.5 and 20 working days: 2.5 D gives 18.75;
        ' 0.5 F gives 0.5 × 7.5 × 20 = 75. H or any other code returns the amount only rounded.
        ' Math.Round to 3 places rounds midpoints to even.
        If Len(sType) > 0 Then
            Select Case UCase(sType)
                Case "D"
                    ConvertToHours = Math.Round(dAmount * dConversionToDay, 3)

                Case "F"
                    ConvertToHours = Math.Round(dAmount * dConversionToDay * dNumberofWorkingDay, 3)

                Case Else
                    ConvertToHours = Math.Round(dAmount, 3)

            End Select
        End If

        Exit Function

    End Function

    ' ###ModelId=43C7243F0026
    Public Function ConvertEffort(ByVal dAmount As Decimal, _
                                  ByVal sType As String, _
                                  ByVal tType As String, _
                                  ByVal dConversionToDay As Decimal, _
                                  ByVal dNumberofWorkingDay As Long) As Decimal

        ' ###ModelId=43C7243F003A
        ConvertEffort = 0

        ' The target unit (tType) is matched first, then the source unit (sType) inside it. If
        ' either code is empty, the amount comes back unrounded from the Else branch.
        If Len(sType) > 0 AndAlso Len(tType) > 0 Then
            Select Case UCase(tType)
                Case "H"    'change to Hours

                    Select Case UCase(sType)
                        Case "D"    'Day
                            ' Days to hours multiply by the factor: 2 days × 7.5 = 15 hours.
                            ConvertEffort = Math.Round(dAmount * dConversionToDay, 3)

                        Case "F"    'FTE
                            ConvertEffort = Math.Round(dAmount * dConversionToDay * dNumberofWorkingDay, 3)

                        Case Else
                            ConvertEffort = Math.Round(dAmount, 3)

                    End Select

                Case "D"    'change to Day

                    Select Case UCase(sType)
                        Case "H"    'Hours
                            ' With a zero factor the division is skipped and the amount comes back
                            ' rounded but unconverted. Otherwise 15 hours / 7.5 = 2 days.
                            If Not dConversionToDay = 0 Then
                                ConvertEffort = Math.Round(dAmount / dConversionToDay, 3)
                            Else
                                ConvertEffort = Math.Round(dAmount, 3)
                            End If

                        Case "F"    'FTE
                            ' FTE to days multiplies by working days only: 0.5 × 20 = 10 days. The
                            ' day factor is not used here.
                            ConvertEffort = Math.Round(dAmount * dNumberofWorkingDay, 3)

                        Case Else
                            ConvertEffort = Math.Round(dAmount, 3)

                    End Select

                Case "F"    'change to FTE

                    Select Case UCase(sType)
                        Case "H"    'Hours
                            ' Both divisors must be non-zero, otherwise the amount is returned
                            ' unconverted. Example: 75 / (7.5 × 20) = 0.5 FTE.
                            If Not dConversionToDay = 0 AndAlso Not dNumberofWorkingDay = 0 Then
                                ConvertEffort = Math.Round(dAmount / (dConversionToDay * dNumberofWorkingDay), 3)
                            Else
                                ConvertEffort = Math.Round(dAmount, 3)
                            End If

                        Case "D"    'Day
                            If Not dNumberofWorkingDay = 0 Then
                                ' Days to FTE divides by working days: 10 / 20 = 0.5. Zero working
                                ' days returns the amount unconverted.
                                ConvertEffort = Math.Round(dAmount / dNumberofWorkingDay, 3)
                            Else
                                ConvertEffort = Math.Round(dAmount, 3)
                            End If

                        Case Else
                            ConvertEffort = Math.Round(dAmount, 3)

                    End Select

                ' An unknown target code rounds the amount without converting it. The same holds
                ' when source and target are equal, since that case falls into each inner Case
                ' Else.
                Case Else
                    ConvertEffort = Math.Round(dAmount, 3)

            End Select
        Else
            ConvertEffort = dAmount

        End If

        Exit Function

    End Function

End Class

''' <summary>
''' Gives the inherited CPDecimal_Base behaviour its own COM GUID and ProgId. It adds no members;
''' the constructor only calls the base.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual)> _
<ComVisible(True)> _
<Guid("74FCBF63-0AB4-435F-A6B9-F806871F1D17")> _
<ProgId("CPUtility.CPDecimal")> _
Public Class CPDecimal
    Inherits CPDecimal_Base

    ' ###ModelId=43C7243C0084
    Public Sub New()
        ' ###ModelId=43C7243C0104
        MyBase.New()
    End Sub

End Class

<ClassInterface(ClassInterfaceType.AutoDual)> _
<ComVisible(True)> _
<Guid("E504D77B-5B2D-4DE3-80EF-1EAD670DD5E8")> _
<ProgId("CPUtility.Feature")> _
Public Class Feature
    Inherits Executor

    Private Const msOBJECT_NAME As String = "Albezo.Utility.Feature"

    ''' <summary>
    ''' Application-level key whose value is a semicolon-separated list of user-agent fragments that
    ''' mark a tablet.
    ''' </summary>
    Private Const Supported_Tablet_Device As String = "SupportedTabletDevice"
    ''' <summary>
    ''' Single-letter desktop browser codes returned by GetBrowserCode. An unrecognised agent gets
    ''' "X".
    ''' </summary>
    Private Const IE As String = "E"
    Private Const Chrome As String = "C"
    Private Const FireFox As String = "F"
    Private Const Safari As String = "S"

    ''' <summary>
    ''' Tablet variants of the browser codes. G is returned when the forceTablet cookie is set but
    ''' the agent itself is not judged a tablet.
    ''' </summary>
    Private Const Tablet_Chrome As String = "T"
    Private Const Tablet_Safari As String = "I"
    Private Const Tablet_FireFox As String = "R"
    Private Const Tablet_Generic As String = "G"

    ' ###ModelId=43C7243D01E7
    Public Overloads Function IsTablet(ByVal GetFromCookies As Boolean) As Boolean  '' Determine from HttpRequest

        ' Passing an empty agent makes the shared overload read HTTP_USER_AGENT from the current
        ' request.
        IsTablet = IsTablet("", GetFromCookies)

    End Function

    ' ###ModelId=43C7243D01E4
    Public Overloads Shared Function IsTablet(ByVal UserAgent As String, Optional ByVal GetFromCookies As Boolean = False) As Boolean

        Dim isTabletDevice As Boolean = False
        Dim TabletList As String = String.Empty
        On Error GoTo ErrorHandler
        If UserAgent.Length = 0 Then
            UserAgent = CStr(ApplicationSettings.GetNamedProperty("Request").ServerVariables("HTTP_USER_AGENT").Item)
        End If

        ' Matching is a case-insensitive substring test, and the first hit ends the loop. An empty
        ' segment, as from a trailing semicolon, gives IndexOf 0 and so matches any agent.
        If ContextUtil.GetNamedProperty("Application")(Supported_Tablet_Device) IsNot Nothing Then
            Dim arrTablet() As String = ContextUtil.GetNamedProperty("Application")(Supported_Tablet_Device).Split(";")
            For Each TabletList In arrTablet
                If UserAgent.ToLower.IndexOf(TabletList.ToLower) > -1 Then
                    isTabletDevice = True
                    Exit For
                End If
            Next
        End If

        ' The cookie is read only when the list found no match and the caller asked for it. Its
        ' value must be exactly "1".
        If isTabletDevice = False And GetFromCookies = True Then
            If CStr(ApplicationSettings.GetNamedProperty("Request").Cookies("forceTablet").Item) = "1" Then
                isTabletDevice = True
            End If
        End If

        Return isTabletDevice

' After logging, the function exits without a set value, so callers see False.
ErrorHandler:
        Call RaiseErrorToEventLog(True)
        Exit Function
    End Function

    ''' <summary>
    ''' Checks run in a fixed order: Trident, Firefox, Chrome, Safari. Chrome agents also contain
    ''' "Safari", so testing Safari before Chrome would misclassify them.
    ''' </summary>
    Public Overloads Shared Function GetBrowserCode() As String

        Dim strNav As Object = ApplicationSettings.GetNamedProperty("Request").ServerVariables("HTTP_USER_AGENT")
        Dim tabletCookie As Object = ApplicationSettings.GetNamedProperty("Request").Cookies("forceTablet")
        Dim bCookieEnabled As Boolean = False
        Dim strNavigator As String = strNav.Item()

        'windows device simulation
        If tabletCookie IsNot Nothing Then
            If CStr(tabletCookie.Item()) = "1" Then
                bCookieEnabled = True
            End If
        End If

        ' InStr returns a position, and any non-zero position counts as True. IE agents never
        ' consult the tablet list; only the cookie can make them G.
        If InStr(1, strNavigator, "Trident") Then 'IE
            If bCookieEnabled = True Then
                Return Tablet_Generic
            Else
                Return IE
            End If
        ElseIf InStr(1, strNavigator, "Firefox") Then 'FireFox
            ' IsTablet is called with cookies off, so only the configured list can produce the
            ' browser-specific tablet code. The cookie alone yields the generic G.
            If Feature.IsTablet(strNavigator) Then
                Return Tablet_FireFox
            Else
                If bCookieEnabled = True Then
                    Return Tablet_Generic
                Else
                    Return FireFox
                End If
            End If
        ElseIf InStr(1, strNavigator, "Chrome") Then 'Chrome
            If Feature.IsTablet(strNavigator) Then
                Return Tablet_Chrome
            Else
                If bCookieEnabled = True Then
                    Return Tablet_Generic
                Else
                    Return Chrome
                End If
            End If
        ElseIf InStr(1, strNavigator, "Safari") Then 'Safari
            If Feature.IsTablet(strNavigator) Then
                Return Tablet_Safari
            Else
                If bCookieEnabled = True Then
                    Return Tablet_Generic
                Else
                    Return Safari
                End If
            End If
        Else
            ' Agents matching none of the four engine names get "X" whatever the cookie holds.
            Return "X"
        End If
    End Function

    ''' <summary>
    ''' Check the specific Feature for KM, check KM, DKM, AKM features if the resource have the DB access right.
    ''' If the feature code is "CKM", will check core, document, media, video and other type KM features if any match, 
    ''' it will return true; otherwise, it will return false.
    ''' </summary>
    Public Function CheckFeature(ByVal sResourceId As String, Optional ByVal sFeatureCode As String = "") As Boolean
        ' Delegates to FeatureCache. Any error is logged and the function then returns the Boolean
        ' default False.
        On Error GoTo ErrorHandler
        Return FeatureCache.CheckFeature( _
        sResourceId, sFeatureCode)
ErrorHandler:
        Call RaiseErrorToEventLog(True)
    End Function

    ''' <summary>
    ''' Check the comma seperated string Feature for KM, check KM, DKM, AKM features if the resource have the DB access right.[,] 
    '''  If one of the feature code is "CKM", will check core, document, media, video and other type KM features if any match
    ''' this function will return true. The input feature code string must use "," to separate. 
    ''' </summary>
    ''' <param name="sFeatureCodes">the feature code array. return true if one of the  given  features exists; otherwise returns false</param>
    Public Function CheckFeatures(ByVal sResourceId As String, Optional ByVal sFeatureCodes As String = "") As Boolean

        On Error GoTo ErrorHandler
        ' The codes string is passed through unchanged, so FeatureCache is what splits it on
        ' commas.
        Return FeatureCache.CheckFeatures(sResourceId, sFeatureCodes)

ErrorHandler:
        Call RaiseErrorToEventLog(True)

    End Function

    ''' <summary>
    ''' Find all KM features for the given resource and return the collection of features available for this resource
    ''' </summary>
    ''' <returns>Return the collection of KM features available for this resource</returns>
    Public Function GetKMFeatures(ByVal sResourceId As String) As Object
        ' Collects the resource's KM feature codes into a late-bound COM dictionary for COM
        ' callers, using each code as both key and value.
        Dim colResourceFeatures = New List(Of String)
        Dim oDictionary As Object
        Dim sFeature As String = String.Empty
        On Error GoTo ErrorHandler
        ' The dictionary is created by ProgId at run time, so a missing registration raises an
        ' error into the handler below.
        oDictionary = CreateObject("caprock.dictionary")

        ' Only these five KM feature codes are requested. Anything FeatureCache returns is copied
        ' into the list before the loop.
        colResourceFeatures.AddRange(FeatureCache.GetResourceFeatures(sResourceId, "CKM,DKM,MKM,VKM,OKM"))

        For Each sFeature In colResourceFeatures
            oDictionary.Add(sFeature.ToString(), sFeature.ToString())
        Next
        Return oDictionary

' After logging, the function returns Nothing, not an empty dictionary.
ErrorHandler:
        Call RaiseErrorToEventLog(True)
    End Function

End Class

#End Region

End Namespace
