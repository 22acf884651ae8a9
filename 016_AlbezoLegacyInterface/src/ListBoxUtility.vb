' Builds ADO recordsets and flag or caption values for list boxes and code/text fields. Each
' function either assembles SQL text or names a stored procedure, and hands it to
' COMUtils.MainExecute, MainExecuteSP or MainExecuteSPParams. Parameters go in as object arrays
' holding name, ADO type, direction, size and value, wrapped in a one-element outer array for the
' call. The functions share no state, so they can be called in any order. Errors jump to a local
' handler that passes them to COMUtils.RaiseErrorToEventLog; the Integer functions first set -1 or
' 1001 there.
Option Explicit On

Module ListBoxUtility

    ''' <summary>
    ''' Returns resources holding any of four feature codes, either directly through ResourceFeature
    ''' or through a role via ResourceRole and RoleFeature. Only undeleted resources with a
    ''' non-historical WorkGroupMember row are included, optionally limited to the resource types
    ''' listed in sResourceAccess.
    ''' </summary>
    Public Function PopulateSalesRep(ByVal oDBConnection As Object, ByVal sConnection As String, ByVal sResourceAccess As String, ByVal bMTS As Boolean) As ADODB.Recordset
        ' Eight descriptors are needed because the SQL has eight positional ? markers, four in
        ' each half of the UNION.
        Dim oOleDBParameters(7) As Object

        On Error GoTo ErrorHandler

        Dim sSQL As String
        Dim iLen As Short
        Dim sCondition As String = ""
        Dim tempResourceAccess As String
        ' Turns a comma list into an SQL IN list, doubling single quotes. For example, "A,B,C"
        ' becomes ",'A'" then ",'A','B'" with "C" left over, and the final step gives
        ' "('A','B','C')". "A" alone gives "('A')", and "A," gives "('A','')". An empty
        ' sResourceAccess leaves sCondition empty, so no type filter is added.
        If Len(sResourceAccess) <> 0 Then
            tempResourceAccess = sResourceAccess
            iLen = InStr(1, tempResourceAccess, ",")
            If iLen <> 0 Then
                Do While Not (iLen = 0)
                    sCondition = sCondition & ",'" & Replace(Left(tempResourceAccess, iLen - 1), "'", "''") & "'"
                    tempResourceAccess = Right(tempResourceAccess, Len(tempResourceAccess) - iLen)
                    iLen = InStr(1, tempResourceAccess, ",")
                Loop
                ' Right(..., Len - 1) drops the leading comma that every loop pass puts in front
                ' of each item before the remaining tail item is appended.
                sCondition = "(" & Right(sCondition, Len(sCondition) - 1) & ",'" & Replace(tempResourceAccess, "'", "''") & "')"
            Else
                sCondition = "('" & Replace(tempResourceAccess, "'", "''") & "')"
            End If
        End If

        ' The first half matches features assigned directly to the resource; the second half
        ' matches features inherited through the resource's roles.
        sSQL = "SELECT R1.ResourceID, R1.Name as Name, R1.AlternateName FROM Resources R1  WITH (NOLOCK), ResourceFeature RF1  WITH (NOLOCK), " & _
            "WorkGroupMember WM1  WITH (NOLOCK)  WHERE R1.ResourceId = RF1.ResourceId AND R1.ResourceId = WM1.ResourceId AND WM1.Historical = 0 AND R1.Deleted = 0 AND (RF1.FeatureCode = ? " & _
            "OR  RF1.FeatureCode = ? " & _
            "OR RF1.FeatureCode = ? " & _
            "OR RF1.FeatureCode = ?) "

        ' The type filter is added to each half separately because each SELECT in a UNION has its
        ' own WHERE clause.
        If Len(sCondition) <> 0 Then
            sSQL = sSQL & " AND R1.ResourceType In " & sCondition
        End If

        ' UNION (not UNION ALL) removes duplicate rows, so a resource that qualifies both directly
        ' and through a role is listed once.
        sSQL = sSQL & " UNION "

        sSQL = sSQL & "SELECT R2.ResourceId, R2.Name as Name, R2.AlternateName FROM Resources R2  WITH (NOLOCK), ResourceRole RR2  WITH (NOLOCK), RoleFeature RF2  WITH (NOLOCK), " & _
            " WorkGroupMember WM2  WITH (NOLOCK) WHERE R2.ResourceId = RR2.ResourceId AND R2.ResourceId = WM2.ResourceId AND WM2.Historical = 0 AND RR2.RoleId = RF2.RoleId AND R2.Deleted = 0 " & _
            " AND (RF2.FeatureCode = ? " & _
            "OR RF2.FeatureCode = ? " & _
            "OR RF2.FeatureCode = ? " & _
            "OR RF2.FeatureCode = ?) "

        If Len(sCondition) <> 0 Then
            sSQL = sSQL & " AND R2.ResourceType In " & sCondition
        End If
        ' ORDER BY applies to the combined UNION result and sorts by the Name alias shared by both
        ' halves.
        sSQL = sSQL & " ORDER BY Name "

        ' Markers bind by position, so P1–P4 fill the first half and P5–P8 repeat the same four
        ' 3-character codes for the second half. Changing the order of the OR terms means changing
        ' both sets together.
        oOleDBParameters(0) = New Object() {"P1", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 3, "MOP"}
        oOleDBParameters(1) = New Object() {"P2", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 3, "COP"}
        oOleDBParameters(2) = New Object() {"P3", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 3, "MAO"}
        oOleDBParameters(3) = New Object() {"P4", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 3, "MDO"}
        oOleDBParameters(4) = New Object() {"P5", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 3, "MOP"}
        oOleDBParameters(5) = New Object() {"P6", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 3, "COP"}
        oOleDBParameters(6) = New Object() {"P7", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 3, "MAO"}
        oOleDBParameters(7) = New Object() {"P8", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 3, "MDO"}

        PopulateSalesRep = COMUtils.MainExecute(oDBConnection, sConnection, True, sSQL, New Object() {oOleDBParameters})
        Exit Function

ErrorHandler:
        If [Err].Number <> 0 Then
            COMUtils.RaiseErrorToEventLog(True)
        End If
    End Function

    ''' <summary>
    ''' Returns undeleted campaigns with their category name, sorted by category and then campaign
    ''' name. The inner join leaves out campaigns whose CampaignCategoryId has no matching category
    ''' row.
    ''' </summary>
    Public Function PopulateCampaign(ByVal oDBConnection As Object, ByVal sConnection As String, ByVal bMTS As Boolean) As ADODB.Recordset

        On Error GoTo ErrorHandler

        Const sSQL As String = "SELECT C.CampaignId, C.Name, CC.Name as Category FROM Campaign C  WITH (NOLOCK), CampaignCategory CC  WITH (NOLOCK) WHERE C.CampaignCategoryid = CC.CampaignCategoryid  And C.Deleted = 0 ORDER BY CC.Name, C.Name"
        PopulateCampaign = COMUtils.MainExecute(oDBConnection, sConnection, True, sSQL, New Object() {})
        Exit Function

ErrorHandler:
        If [Err].Number <> 0 Then
            COMUtils.RaiseErrorToEventLog(True)
        End If
    End Function

    ''' <summary>
    ''' Runs MTS_PopulateContacts for a resource and customer GUID pair.
    ''' </summary>
    Public Function PopulateContacts(ByVal oDBConnection As Object, ByVal sConnection As String, ByVal sResourceId As String, ByVal sCustomerId As String, ByVal bMTS As Boolean) As ADODB.Recordset

        Dim oOleDBParameters(1) As Object

        On Error GoTo ErrorHandler

        ' If either id is empty, the function returns Nothing without contacting the database.
        If Len(sCustomerId) = 0 Or Len(sResourceId) = 0 Then Exit Function

        Const sContactsSP As String = "MTS_PopulateContacts"

        oOleDBParameters(0) = New Object() {"P1", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, COMUtils.VB2SQLString(sResourceId)}

        oOleDBParameters(1) = New Object() {"P2", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, COMUtils.VB2SQLString(sCustomerId)}

        PopulateContacts = COMUtils.MainExecuteSP(oDBConnection, sConnection, True, sContactsSP, New Object() {oOleDBParameters})
        Exit Function

ErrorHandler:
        If [Err].Number <> 0 Then
            COMUtils.RaiseErrorToEventLog(True)
        End If
    End Function

    ''' <summary>
    ''' Lists undeleted currencies with descriptions in the language stored in Version.dbLanguage,
    ''' sorted by description. The language comes from the database row, not from the sLanguage
    ''' argument.
    ''' </summary>
    Public Function PopulateCurrency(ByVal oDBConnection As Object, ByVal sConnection As String, ByVal sLanguage As String, ByVal bMTS As Boolean) As ADODB.Recordset

        Dim oOleDBParameters(0) As Object

        On Error GoTo ErrorHandler

        Const sSQL As String = "SELECT CD.Code, CD.Description FROM Version V  WITH (NOLOCK), Currency C  WITH (NOLOCK) INNER JOIN CurrencyDescription CD  WITH (NOLOCK) ON C.Code = CD.Code WHERE C.Deleted = 0 AND CD.Language = V.dbLanguage ORDER BY CD.Description"

        PopulateCurrency = COMUtils.MainExecute(oDBConnection, sConnection, True, sSQL, New Object() {})

        Exit Function

ErrorHandler:
        If [Err].Number <> 0 Then
            COMUtils.RaiseErrorToEventLog(True)
        End If
    End Function

    ''' <summary>
    ''' Runs MTS_PopulateCustomers for a resource and a 3-character customer type. The all-customers
    ''' flag is sent as 1 or 0.
    ''' </summary>
    Public Function PopulateCustomers(ByVal oDBConnection As Object, ByVal sConnection As String, ByVal sResourceId As String, ByVal sCustomerType As String, ByVal bAllCustomers As Boolean, ByVal bMTS As Boolean, Optional ByVal sCustomerName As String = "") As ADODB.Recordset
        ' Declared without a type, so the variable is an Object until ReDim makes it an array.
        ' That lets it be resized to three or four elements.
        Dim oOleDBParameters

        On Error GoTo ErrorHandler

        ' An empty resource id or customer type returns Nothing before any database call.
        If Len(sResourceId) = 0 Or Len(sCustomerType) = 0 Then Exit Function

        ReDim oOleDBParameters(2)
        oOleDBParameters(0) = New Object() {"P1", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sResourceId}
        oOleDBParameters(1) = New Object() {"P2", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 3, sCustomerType}
        oOleDBParameters(2) = New Object() {"P3", ADODB.DataTypeEnum.adBoolean, ADODB.ParameterDirectionEnum.adParamInput, Nothing, IIf(bAllCustomers = True, 1, 0)}
        ' The name filter P4 is added only when not all customers are wanted. With bAllCustomers
        ' True the procedure receives just three parameters, and sCustomerName is ignored.
        If bAllCustomers = False Then
            ' Preserve keeps the three descriptors already built while adding a fourth slot.
            ReDim Preserve oOleDBParameters(3)
            oOleDBParameters(3) = New Object() {"P4", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 256, COMUtils.VB2SQLString(sCustomerName)}
        End If

        PopulateCustomers = COMUtils.MainExecuteSP(oDBConnection, sConnection, True, "MTS_PopulateCustomers", New Object() {oOleDBParameters})

        Exit Function

ErrorHandler:
        If [Err].Number <> 0 Then
            COMUtils.RaiseErrorToEventLog(True)
        End If
    End Function


    ''' <summary>
    ''' Runs FindLookupCode with a table name and two workgroup GUIDs. No argument is checked for
    ''' emptiness here, and the values are passed as given.
    ''' </summary>
    Public Function PopulateLookUpCode(ByVal oDBConnection As Object, ByVal sConnection As String, ByVal sTable As String, ByVal sGlobalWorkGroupId As Object, ByVal sWorkGroupId As String, ByVal bMTS As Boolean) As ADODB.Recordset
        Dim oOleDBParameters(2)

        On Error GoTo ErrorHandler

        oOleDBParameters(0) = New Object() {"TableName", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 256, sTable}

        oOleDBParameters(1) = New Object() {"GlobalWorkgroupId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sGlobalWorkGroupId}

        oOleDBParameters(2) = New Object() {"WorkgroupId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sWorkGroupId}
        PopulateLookUpCode = COMUtils.MainExecuteSP(oDBConnection, sConnection, True, "FindLookupCode", New Object() {oOleDBParameters})

        Exit Function

ErrorHandler:
        If [Err].Number <> 0 Then
            COMUtils.RaiseErrorToEventLog(True)
        End If
    End Function

    Public Function IsCodeTextMandatory(ByVal oDBConnection As Object, ByVal sConnection As String, ByVal sType As Object, ByVal sLanguage As String, ByRef bCode1Mandatory As Object, ByRef bCode2Mandatory As Object, ByRef bCode3Mandatory As Object, ByRef bText1Mandatory As Object, ByRef bText2Mandatory As Object, ByRef bText3Mandatory As Object, ByVal bMTS As Boolean) As Integer
        '********************************************************************************
        'Description:  This function reads from Code Text Mandatory Table
        'Returns:       0    - Success
        '               -1   - Fail
        '********************************************************************************
        Dim oOleDBParameters(2)

        On Error GoTo ErrorHandler

        ' This early exit leaves the ByRef flags untouched and returns the Integer default 0, the
        ' same value as success.
        If Len(sLanguage) = 0 Or Len(sType) = 0 Then
            Exit Function
        End If

        oOleDBParameters(0) = New Object() {"Language", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 3, sLanguage}

        oOleDBParameters(1) = New Object() {"Type", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 15, sType}

        ' Mandatory = 1 selects the mandatory mode of the shared procedure. IsCodeTextUnUsed calls
        ' the same procedure with 0 and reads the UnUsed column instead.
        oOleDBParameters(2) = New Object() {"Mandatory", ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamInput, Nothing, 1}

        Dim oRecordSet As ADODB.Recordset

        oRecordSet = COMUtils.MainExecuteSP(oDBConnection, sConnection, True, "MTS_GetCodeTextMandatoryUnused", New Object() {oOleDBParameters})

        Dim bStatus As Boolean
        Dim sItem As Object

        ' Each row sets one flag. For example, with sType "Opp", a row whose Item is "OppCode2"
        ' and whose Mandatory is 1 sets bCode2Mandatory to True. A non-numeric Mandatory value
        ' gives False, rows with other Item values are ignored, and a flag with no matching row
        ' keeps the caller's value.
        While Not oRecordSet.EOF

            If IsNumeric(oRecordSet.Fields("Mandatory").Value) Then
                If CShort(oRecordSet.Fields("Mandatory").Value) <> 0 Then
                    bStatus = True
                Else
                    bStatus = False
                End If
            Else
                bStatus = False
            End If

            sItem = oRecordSet.Fields("Item").Value & vbNullString

            If sItem = sType & "Code1" Then
                bCode1Mandatory = bStatus
            ElseIf sItem = sType & "Code2" Then
                bCode2Mandatory = bStatus
            ElseIf sItem = sType & "Code3" Then
                bCode3Mandatory = bStatus
            ElseIf sItem = sType & "Text1" Then
                bText1Mandatory = bStatus
            ElseIf sItem = sType & "Text2" Then
                bText2Mandatory = bStatus
            ElseIf sItem = sType & "Text3" Then
                bText3Mandatory = bStatus
            End If

            oRecordSet.MoveNext()

        End While
        ' The normal path closes the recordset here. The handler closes it only if an error left
        ' it open.
        oRecordSet.Close()
        oRecordSet = Nothing

        IsCodeTextMandatory = 0   'success
        Exit Function


ErrorHandler:
        IsCodeTextMandatory = -1
        If [Err].Number <> 0 Then
            COMUtils.RaiseErrorToEventLog(True)
        End If
        ' If the error happened before the procedure returned, oRecordSet is still Nothing and
        ' this cleanup is skipped.
        If (Not oRecordSet Is Nothing) Then
            If (oRecordSet.State = ADODB.ObjectStateEnum.adStateOpen) Then
                oRecordSet.Close()
            End If

            oRecordSet = Nothing
        End If


    End Function
    ''' <summary>
    ''' Same flow as IsCodeTextMandatory, but it sends Mandatory = 0 and reads the UnUsed column.
    ''' Each ...Used output is therefore True when that row's UnUsed value is numeric and non-zero.
    ''' </summary>
    Public Function IsCodeTextUnUsed(ByVal oDBConnection As Object, ByVal sConnection As String, ByVal sType As String, ByVal sLanguage As String, ByRef bCode1Used As Object, ByRef bCode2Used As Object, ByRef bCode3Used As Object, ByRef bText1Used As Object, ByRef bText2Used As Object, ByRef bText3Used As Object, ByVal bMTS As Boolean) As Integer
        Dim oOleDBParameters(2)

        On Error GoTo ErrorHandler

        ' Returns 0 with the outputs untouched when the language or type is empty.
        If Len(sLanguage) = 0 Or Len(sType) = 0 Then
            Exit Function
        End If

        oOleDBParameters(0) = New Object() {"Language", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 3, sLanguage}

        oOleDBParameters(1) = New Object() {"Type", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 15, sType}

        oOleDBParameters(2) = New Object() {"Mandatory", ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamInput, Nothing, 0}

        Dim oRecordSet As ADODB.Recordset

        oRecordSet = COMUtils.MainExecuteSP(oDBConnection, sConnection, True, "MTS_GetCodeTextMandatoryUnused", New Object() {oOleDBParameters})

        Dim bStatus As Boolean
        Dim sItem As Object

        While Not oRecordSet.EOF

            If IsNumeric(oRecordSet.Fields("UnUsed").Value) Then
                If CShort(oRecordSet.Fields("UnUsed").Value) <> 0 Then
                    bStatus = True
                Else
                    bStatus = False
                End If
            Else
                bStatus = False
            End If

            ' Items are matched as sType followed by Code1–Code3 or Text1–Text3. Rows for other
            ' types or items are skipped.
            sItem = oRecordSet.Fields("Item").Value & vbNullString
            If sItem = sType & "Code1" Then
                bCode1Used = bStatus
            ElseIf sItem = sType & "Code2" Then
                bCode2Used = bStatus
            ElseIf sItem = sType & "Code3" Then
                bCode3Used = bStatus
            ElseIf sItem = sType & "Text1" Then
                bText1Used = bStatus
            ElseIf sItem = sType & "Text2" Then
                bText2Used = bStatus
            ElseIf sItem = sType & "Text3" Then
                bText3Used = bStatus
            End If

            oRecordSet.MoveNext()

        End While
        ' The handler below repeats this close only when an error interrupted the loop with the
        ' recordset still open.
        oRecordSet.Close()
        oRecordSet = Nothing

        IsCodeTextUnUsed = 0   'success
        Exit Function

ErrorHandler:
        IsCodeTextUnUsed = -1
        If [Err].Number <> 0 Then
            COMUtils.RaiseErrorToEventLog(True)
        End If

        If (Not oRecordSet Is Nothing) Then
            If (oRecordSet.State = ADODB.ObjectStateEnum.adStateOpen) Then
                oRecordSet.Close()
            End If

            oRecordSet = Nothing
        End If
    End Function

    ''' <summary>
    ''' Fills six ByRef captions from MTS_GetCodeTextCaptions. The ITDFlag parameter tells the
    ''' procedure whether the CompanyProfile setting equals ITD, compared without regard to case.
    ''' </summary>
    Public Function GetCodeTextCaptions(ByVal oDBConnection As Object, ByVal sConnection As String, ByVal sType As String, ByVal sLanguage As String, ByRef sCode1Caption As Object, ByRef sCode2Caption As Object, ByRef sCode3Caption As Object, ByRef sText1Caption As Object, ByRef sText2Caption As Object, ByRef sText3Caption As Object, ByVal bMTS As Boolean) As Integer
        Dim oOleDBParameters(2)
        Dim oRecordSet As ADODB.Recordset
        Dim sStatus As String

        Dim bITDFlag As Boolean = False
        ' This runs before On Error GoTo is set, so an exception while reading the setting reaches
        ' the caller instead of the local handler.
        If UCase(ApplicationSettings.GetApplicationProperty("CompanyProfile")) = "ITD" Then
            bITDFlag = True
        End If

        On Error GoTo ErrorHandler

        ' With an empty language or type, the captions are left as passed and 0 is returned.
        If Len(sLanguage) = 0 Or Len(sType) = 0 Then
            Exit Function
        End If

        oOleDBParameters(0) = New Object() {"Language", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 3, sLanguage}

        oOleDBParameters(1) = New Object() {"Type", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 15, sType}

        oOleDBParameters(2) = New Object() {"ITDFlag", ADODB.DataTypeEnum.adBoolean, ADODB.ParameterDirectionEnum.adParamInput, Nothing, bITDFlag}

        oRecordSet = COMUtils.MainExecuteSP(oDBConnection, sConnection, True, "MTS_GetCodeTextCaptions", New Object() {oOleDBParameters})

        Dim sItem As Object

        While Not oRecordSet.EOF

            ' Each matching row copies its Caption into the output for its item. Captions with no
            ' matching row keep the caller's value, and a later duplicate row overwrites an
            ' earlier one.
            sStatus = oRecordSet.Fields("Caption").Value & vbNullString

            sItem = oRecordSet.Fields("Item").Value & vbNullString

            If sItem = sType & "Code1" Then
                sCode1Caption = sStatus
            ElseIf sItem = sType & "Code2" Then
                sCode2Caption = sStatus
            ElseIf sItem = sType & "Code3" Then
                sCode3Caption = sStatus
            ElseIf sItem = sType & "Text1" Then
                sText1Caption = sStatus
            ElseIf sItem = sType & "Text2" Then
                sText2Caption = sStatus
            ElseIf sItem = sType & "Text3" Then
                sText3Caption = sStatus
            End If

            oRecordSet.MoveNext()

        End While
        oRecordSet.Close()
        oRecordSet = Nothing

        GetCodeTextCaptions = 0   'success
        Exit Function


ErrorHandler:
        GetCodeTextCaptions = -1
        If [Err].Number <> 0 Then
            COMUtils.RaiseErrorToEventLog(True)
        End If

        ' Closes the recordset only if it exists and is still open, so cleanup after an early
        ' failure does not raise again.
        If (Not oRecordSet Is Nothing) Then
            If (oRecordSet.State = ADODB.ObjectStateEnum.adStateOpen) Then
                oRecordSet.Close()
            End If

            oRecordSet = Nothing
        End If
    End Function

    ''' <summary>
    ''' Runs FindCodeDetail for a code type within a global and a local workgroup. It does no
    ''' emptiness checks, and each value passes through COMUtils.VB2SQLString first.
    ''' </summary>
    Public Function PopulateCodeDetail(ByVal oDBConnection As Object, ByVal sConnection As String, ByVal sCodeType As Object, ByVal sGlobalWorkGroupId As Object, ByVal sWorkGroupId As String, ByVal bMTS As Boolean) As ADODB.Recordset
        Dim oOleDBParameters(2)

        On Error GoTo ErrorHandler

        oOleDBParameters(0) = New Object() {"GlobalWorkGroupId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, COMUtils.VB2SQLString(sGlobalWorkGroupId)}

        oOleDBParameters(1) = New Object() {"WorkGroupId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, COMUtils.VB2SQLString(sWorkGroupId)}

        oOleDBParameters(2) = New Object() {"CodeType", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 30, COMUtils.VB2SQLString(sCodeType)}

        PopulateCodeDetail = COMUtils.MainExecuteSP(oDBConnection, sConnection, True, "FindCodeDetail", New Object() {oOleDBParameters})

        Exit Function
ErrorHandler:
        If [Err].Number <> 0 Then
            COMUtils.RaiseErrorToEventLog(True)
        End If
    End Function

    ''' <summary>
    ''' Runs MTS_GetAvailableToResources for a data GUID and a 3-character type.
    ''' </summary>
    Public Function GetAvailableToResources(ByVal oDBConnection As Object, ByVal sConnection As String, ByVal sDataId As String, ByVal sType As String, ByVal bMTS As Boolean) As ADODB.Recordset
        Dim oOleDBParameters(1)

        On Error GoTo ErrorHandler

        ' Only sDataId is checked. An empty id returns Nothing, while an empty sType is still
        ' sent.
        If Len(sDataId) = 0 Then Exit Function

        oOleDBParameters(0) = New Object() {"DataId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, COMUtils.VB2SQLString(sDataId)}

        oOleDBParameters(1) = New Object() {"Type", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 3, COMUtils.VB2SQLString(sType)}

        GetAvailableToResources = COMUtils.MainExecuteSP(oDBConnection, sConnection, True, "MTS_GetAvailableToResources", New Object() {oOleDBParameters})

        Exit Function

ErrorHandler:
        If [Err].Number <> 0 Then
            COMUtils.RaiseErrorToEventLog(True)
        End If
    End Function

    ''' <summary>
    ''' Returns Code and Description rows from a code table. Country is filtered by language,
    ''' SalesStatusFromOpp reads SalesStatus without codes U and P, and any other name is read as
    ''' given. Results are sorted by description in every case.
    ''' </summary>
    Public Function PopulateListboxCode(ByVal oDBConnection As Object, ByVal sConnection As String, ByVal sLanguage As String, ByVal sTable As String, ByVal bMTS As Boolean) As ADODB.Recordset
        On Error GoTo ErrorHandler

        Dim sSQL As String
        If sTable = "Country" Then
            ' Doubling single quotes keeps a language value such as O'X inside its string literal.
            sSQL = "SELECT Code, Description FROM " & QuoteTableName(sTable) & " WITH (NOLOCK) WHERE Deleted = 0 AND Language='" & Replace(sLanguage, "'", "''") & "' ORDER BY Description"
        ElseIf sTable = "SalesStatusFromOpp" Then
            ' The alias is replaced by the real table name. That fixed name is inserted with Trim
            ' only, not through QuoteTableName.
            sTable = "SalesStatus"
            sSQL = "SELECT Code, Description FROM " & Trim(sTable) & " WITH (NOLOCK) WHERE Deleted = 0 AND Code not in('U','P') ORDER BY Description"
        Else
            ' Callers' table names go through QuoteTableName, so only a table or schema-qualified
            ' name can be inserted as the FROM target.
            sSQL = "SELECT Code, Description FROM " & QuoteTableName(sTable) & " WITH (NOLOCK) WHERE Deleted = 0 ORDER BY Description"
        End If
        PopulateListboxCode = COMUtils.MainExecute(oDBConnection, sConnection, True, sSQL, New Object() {})

        Exit Function

ErrorHandler:
        If [Err].Number <> 0 Then
            COMUtils.RaiseErrorToEventLog(True)
        End If
    End Function

    ''' <summary>
    ''' Brackets each dot-separated part and doubles any closing bracket. For example, "dbo.Country"
    ''' becomes "[dbo].[Country]" and "a]b" becomes "[a]]b]". Only outer whitespace is trimmed, so
    ''' spaces next to a dot stay inside the brackets.
    ''' </summary>
    Private Function QuoteTableName(ByVal sName As String) As String
        Dim sParts() As String = Split(Trim(sName), ".")
        Dim i As Integer
        For i = 0 To UBound(sParts)
            sParts(i) = "[" & Replace(sParts(i), "]", "]]") & "]"
        Next
        Return Join(sParts, ".")
    End Function

    ''' <summary>
    ''' Gets a customer count through the MTS_PopulateCustomersCount output parameter.
    ''' </summary>
    Public Function CustomerCount(ByVal oDBConnection As Object, ByVal sConnection As String, ByVal sResourceId As String, ByVal bQualified As Boolean, ByVal bMTS As Boolean) As Integer
        Const sSP As String = "MTS_PopulateCustomersCount"
        Dim oOleDBParameters(2)
        Dim oParms As Object = Nothing

        On Error GoTo ErrorHandler

        oOleDBParameters(0) = New Object() {"P1", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sResourceId}

        oOleDBParameters(1) = New Object() {"P2", ADODB.DataTypeEnum.adBoolean, ADODB.ParameterDirectionEnum.adParamInput, Nothing, bQualified}

        ' The output descriptor has only name, type and direction, with no size or value.
        oOleDBParameters(2) = New Object() {"P3", ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamOutput}

        ' MainExecuteSPParams fills oParms, and the count is read from oParms(0)(1).
        Call COMUtils.MainExecuteSPParams(oDBConnection, sConnection, True, sSP, oParms, New Object() {oOleDBParameters})

        ' If the value is numeric it is returned. Otherwise control falls through into
        ' ErrorHandler, which returns 1001; Err.Number is 0 in that case, so nothing is logged.
        If IsNumeric(oParms(0)(1)) Then
            CustomerCount = oParms(0)(1)
            Exit Function
        End If

ErrorHandler:
        ' Both real errors and a non-numeric output end with 1001.
        CustomerCount = 1001
        If [Err].Number <> 0 Then
            COMUtils.RaiseErrorToEventLog(True)
        End If
    End Function

    ''' <summary>
    ''' Lists undeleted resources that have a non-historical workgroup membership, with their base
    ''' currency. The list is optionally limited to resource types parsed from sResourceAccess the
    ''' same way as in PopulateSalesRep, so "A,B" gives "('A','B')".
    ''' </summary>
    Public Function PopulateResourceListBox(ByVal oDBConnection As Object, ByVal sConnection As String, ByVal sResourceAccess As String, ByVal bMTS As Boolean) As ADODB.Recordset

        On Error GoTo ErrorHandler

        Dim sSQL As String
        Dim iLen As Short
        Dim sCondition As String = ""
        Dim tempResourceAccess As String
        If Len(sResourceAccess) <> 0 Then
            tempResourceAccess = sResourceAccess
            iLen = InStr(1, tempResourceAccess, ",")
            If iLen <> 0 Then
                Do While Not (iLen = 0)
                    sCondition = sCondition & ",'" & Replace(Left(tempResourceAccess, iLen - 1), "'", "''") & "'"
                    tempResourceAccess = Right(tempResourceAccess, Len(tempResourceAccess) - iLen)
                    iLen = InStr(1, tempResourceAccess, ",")
                Loop
                sCondition = "(" & Right(sCondition, Len(sCondition) - 1) & ",'" & Replace(tempResourceAccess, "'", "''") & "')"
            Else
                sCondition = "('" & Replace(tempResourceAccess, "'", "''") & "')"
            End If
        End If
        sSQL = "SELECT R.ResourceId, R.Name, R.AlternateName, R.Basecurrency " & _
               "FROM Resources R  WITH (NOLOCK), WorkGroupMember WM  WITH (NOLOCK) " & _
               " WHERE R.ResourceId = WM.ResourceId AND WM.Historical = 0 AND R.Deleted = 0 "

        If Len(sCondition) <> 0 Then
            ' ResourceType is unqualified here and resolves against the joined tables.
            sSQL = sSQL & " AND ResourceType In " & sCondition
        End If

        sSQL = sSQL & " ORDER BY Name"

        PopulateResourceListBox = COMUtils.MainExecute(oDBConnection, sConnection, True, sSQL, New Object() {})

        Exit Function

ErrorHandler:
        If [Err].Number <> 0 Then
            COMUtils.RaiseErrorToEventLog(True)
        End If
    End Function

    ''' <summary>
    ''' With no As clause the result is Object; it holds the recordset from
    ''' MTS_PopulateOppBillOffice.
    ''' </summary>
    Public Function PopulateBillingOffice(ByVal oDBConnection As Object, ByVal sConnection As String, ByVal sCurrency As String, ByVal sBillingOfficeId As String, ByVal bMTS As Boolean)

        Dim oOleDBParameters(1)

        On Error GoTo ErrorHandler

        ' An empty currency returns Nothing before any parameter is built.
        If Len(sCurrency) = 0 Then Exit Function
        oOleDBParameters(0) = New Object() {"Cur", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 3, COMUtils.VB2SQLString(sCurrency)}

        ' An empty billing office id is sent as DBNull, so the procedure receives NULL rather than
        ' an empty string that could not be read as a GUID.
        If Len(sBillingOfficeId) = 0 Then
            oOleDBParameters(1) = New Object() {"BOId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, DBNull.Value}
        Else
            oOleDBParameters(1) = New Object() {"BOId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sBillingOfficeId}
        End If

        PopulateBillingOffice = COMUtils.MainExecuteSP(oDBConnection, sConnection, True, "MTS_PopulateOppBillOffice", New Object() {oOleDBParameters})
        Exit Function

ErrorHandler:
        If [Err].Number <> 0 Then
            COMUtils.RaiseErrorToEventLog(True)
        End If
    End Function

End Module
