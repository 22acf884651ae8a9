' Looks up captions, singular and plural titles, and mandatory and unused flags for UI items from
' the TitleDefinition and TitleDefinitionDescription tables, and returns them through ByRef
' arguments. Each public function builds a parameterised SELECT, runs it through MainExecute, and
' walks the recordset. Each row is assigned to the output that matches either its
' TitleDefinitionType or the last five characters of its Item. Caption text comes from the
' database function F_GetCaption, which is given the language and a flag set when the
' CompanyProfile setting is "ITD". A function returns 0 when it finishes or when a required input
' is empty, and -1 after an error has been logged, closing the recordset if it is still open.
Imports ADODB
Imports Albezo.LegacyInterface.Utility

Namespace Utility
<System.Runtime.InteropServices.ProgId("CPUtility.Caption")> <System.Runtime.InteropServices.Guid("4aec485a-ed16-4468-aa1e-a3592344683e")> <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> <System.Runtime.InteropServices.ComVisible(True)> Public Class Caption
	Inherits Executor
	'constants
	Private Const msOBJECT_NAME As String = "Albezo.Utility.Caption"
	'************************************************************************************
	'Function    - GetTitleDefinitions
	'Purpose     - populates the values for Titles - Singular Title, Plural Title, and Caption
	'Inputs      - db connection, item, language
	'Outputs     - sCaption, SingleTitle, sPluralTitle - pass by reference variables
	'Returns     - 0 if no errors
	Public Function GetTitleDefinitions(ByRef oDBConnection As Object, ByVal sItem As String, ByVal sLanguage As String, ByRef sCaption As Object, ByRef SingleTitle As Object, ByRef sPluralTitle As Object) As Integer
		
		Dim sSQL As String
		Dim ors As ADODB.Recordset
		Dim args(2) As Object
		Dim bITD As Boolean
		
		On Error GoTo ErrHandler
		' With an empty item or language nothing is queried, the ByRef outputs keep whatever the
		' caller passed in, and the function returns the Integer default of 0.
		If Len(sItem) = 0 Or Len(sLanguage) = 0 Then Exit Function
		
		bITD = False
		' UCase makes the comparison case-insensitive, so "itd" and "ITD" both set the flag. The
		' flag is passed to F_GetCaption as its second argument.
		If UCase(ApplicationSettings.GetApplicationProperty("CompanyProfile")) = "ITD" Then bITD = True
		
		sSQL = "SELECT DISTINCT TD.TitleDefinitionType, dbo.F_GetCaption(?,TD.TitleDefinitionType,TD.Item,?) AS Caption FROM TitleDefinitionDescription TD WITH (NOLOCK) , TitleDefinition T WITH (NOLOCK) WHERE TD.Item = T.Item AND TD.TitleDefinitionType = T.TitleDefinitionType AND TD.Item = ?"
		' The ? placeholders are positional, and args lists them in the order they appear in the
		' SQL: Language, ITDFlag, Item. Each entry holds a name, ADO type, direction, size and
		' value.
		args(0) = New Object() {"Language", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 3, sLanguage}
		args(1) = New Object() {"ITDFlag", DataTypeEnum.adBoolean, ParameterDirectionEnum.adParamInput, Nothing, bITD}
        args(2) = New Object() {"Item", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 30, sItem}
        ors = MainExecute(oDBConnection, msConnectionString, True, sSQL, args)
		
		'Process the results
		Do While Not ors.EOF
			' Rows are told apart by TitleDefinitionType. SINGULARTITLE and PLURALTITLE fill their
			' own outputs and any other type goes to sCaption, so when several other types exist
			' the last row read wins. An output with no matching row is left unchanged.
			Select Case UCase(SQLGetStrValuesByCol(ors, 0, ""))
				Case "SINGULARTITLE"
					SingleTitle = SQLGetStrValuesByCol(ors, 1, "")
				Case "PLURALTITLE"
					sPluralTitle = SQLGetStrValuesByCol(ors, 1, "")
				Case Else
					sCaption = SQLGetStrValuesByCol(ors, 1, "")
			End Select
			
			ors.MoveNext()
		Loop 
		
		ors.Close()
		ors = Nothing
		
        Exit Function

ErrHandler:
        ' Control reaches here on any runtime error, including a failed MainExecute. In that case
        ' ors is still Nothing, so only the logging runs. Outputs assigned before the error keep
        ' their values.
        GetTitleDefinitions = -1
		RaiseErrorToEventLog(True)
		If Not ors Is Nothing Then 
			If ors.State = ADODB.ObjectStateEnum.adStateOpen Then ors.Close()
            ors = Nothing
		End If
	End Function
	'************************************************************************************
	'Function    - GetCaptions
	'Purpose     - populates the UICaption values for Dropdowns - Workcode1... 3
	'Inputs      - db connection, type, language
	'Outputs     - sCode1Caption, sCode2Caption, sCode3Caption, sText1Caption, sText2Caption, sText3Caption - pass by reference variables
	'Returns     - 0 if no errors
    Public Function GetCaptions(ByRef oDBConnection As Object, ByVal sType As String, ByVal sLanguage As String, ByRef sCode1Caption As Object, ByRef sCode2Caption As Object, ByRef sCode3Caption As Object, ByRef sText1Caption As Object, ByRef sText2Caption As Object, ByRef sText3Caption As Object) As Integer

        Dim sSQL As String
        Dim ors As ADODB.Recordset
        Dim sCaption As String
        Dim sCodeType As String
        Dim sTextType As String
        Dim args(3) As Object
        Dim bITD As Boolean

        On Error GoTo ErrHandler
        ' An empty type or language returns 0 and leaves all six outputs as the caller passed
        ' them.
        If Len(sType) = 0 Or Len(sLanguage) = 0 Then Exit Function

        'get the type names
        sCodeType = sType & "Code"
        ' Both TitleDefinitionTypes are built from the one prefix, so an sType of "X" queries the
        ' types "XCode" and "XText".
        sTextType = sType & "Text"

        bITD = False
        If UCase(ApplicationSettings.GetApplicationProperty("CompanyProfile")) = "ITD" Then bITD = True

        ' The placeholder order is Language, ITDFlag, CodeType, TextType, which matches args(0)
        ' through args(3). Returning TD.Item lets the loop route each caption by its suffix.
        sSQL = "SELECT DISTINCT TD.Item, dbo.F_GetCaption(?,TD.TitleDefinitionType,TD.Item,?) AS Caption FROM TitleDefinitionDescription TD WITH (NOLOCK) , TitleDefinition T WITH (NOLOCK)  WHERE TD.Item = T.Item AND TD.TitleDefinitionType = T.TitleDefinitionType AND (TD.TitleDefinitionType = ? OR TD.TitleDefinitionType = ?)"
        args(0) = New Object() {"Language", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 3, sLanguage}
        args(1) = New Object() {"ITDFlag", DataTypeEnum.adBoolean, ParameterDirectionEnum.adParamInput, Nothing, bITD}
        args(2) = New Object() {"CodeType", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 30, sCodeType}
        args(3) = New Object() {"TextType", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 30, sTextType}
        ors = MainExecute(oDBConnection, msConnectionString, True, sSQL, args)

        'Process the results
        Do While Not ors.EOF
            ' Concatenating with Nothing converts the field value to a String before it is stored
            ' in sCaption.
            sCaption = ors.Fields("Caption").Value & Nothing

            ' Only the last five characters of Item, upper-cased, choose the output. An Item
            ' ending in "code2" or "Code2" fills sCode2Caption, Items with any other ending are
            ' skipped, and a later row with the same ending overwrites an earlier one.
            Select Case UCase(Right(ors.Fields("Item").Value & vbNullString, 5))
                Case "CODE1"
                    sCode1Caption = sCaption
                Case "CODE2"
                    sCode2Caption = sCaption
                Case "CODE3"
                    sCode3Caption = sCaption
                Case "TEXT1"
                    sText1Caption = sCaption
                Case "TEXT2"
                    sText2Caption = sCaption
                Case "TEXT3"
                    sText3Caption = sCaption
            End Select

            ors.MoveNext()
        Loop

        ors.Close()
        ors = Nothing

        Exit Function

ErrHandler:
        ' On error -1 is returned after logging. Captions already assigned before the failure stay
        ' set.
        GetCaptions = -1
        RaiseErrorToEventLog(True)
        If Not ors Is Nothing Then
            If ors.State = ADODB.ObjectStateEnum.adStateOpen Then ors.Close()
            ors = Nothing
        End If
    End Function
	'************************************************************************************
	'Function    - IsMandatory
	'Purpose     - populates the Mandatory values for Dropdowns - Workcode1... 3
	'Inputs      - db connection, type, language
	'Outputs     - bCode1Mandatory, bCode2Mandatory, bCode3Mandatory, bText1Mandatory, bText2Mandatory, bText3Mandatory - pass by reference variables
	'Returns     - 0 if no errors
    Public Function IsMandatory(ByRef oDBConnection As Object, ByVal sType As String, ByVal sLanguage As String, _
                                   ByRef bCode1Mandatory As Object, ByRef bCode2Mandatory As Object, ByRef bCode3Mandatory As Object, _
                                   ByRef bText1Mandatory As Object, ByRef bText2Mandatory As Object, ByRef bText3Mandatory As Object) As Integer

        Dim sSQL As String
        Dim ors As ADODB.Recordset
        Dim sCodeType As String
        Dim sTextType As String
        Dim bMandatoryFlag As Boolean
        Dim args(1) As Object

        On Error GoTo ErrHandler
        ' sLanguage is only checked for emptiness here; the query below does not use it.
        If Len(sType) = 0 Or Len(sLanguage) = 0 Then Exit Function

        'get the type names
        sCodeType = sType & "Code"
        sTextType = sType & "Text"

        ' This query reads the raw Mandatory column rather than a caption, so there are no
        ' language or ITD parameters. args holds only the two type names, in placeholder order.
        sSQL = "SELECT DISTINCT TD.Item, T.Mandatory " & _
            "FROM TitleDefinitionDescription TD WITH (NOLOCK) , TitleDefinition T WITH (NOLOCK)  " & _
            "WHERE TD.Item = T.Item AND TD.TitleDefinitionType = T.TitleDefinitionType " & _
            "AND (TD.TitleDefinitionType = ? OR TD.TitleDefinitionType = ?)"
        args(0) = New Object() {"CodeType", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 30, sCodeType}
        args(1) = New Object() {"TextType", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 30, sTextType}
        ors = MainExecute(oDBConnection, msConnectionString, True, sSQL, args)

        'Process the results
        Do While Not ors.EOF
            ' A numeric value counts as True when CShort gives a non-zero result: 1 gives True and
            ' 0 gives False. Null or non-numeric values count as False, and a number outside the
            ' Short range overflows and jumps to ErrHandler.
            If IsNumeric(ors.Fields("Mandatory").Value) Then
                If CShort(ors.Fields("Mandatory").Value) Then
                    bMandatoryFlag = True
                Else
                    bMandatoryFlag = False
                End If
            Else
                bMandatoryFlag = False
            End If

            ' Uses the same suffix routing as GetCaptions, so the flag for an Item ending in TEXT3
            ' goes to bText3Mandatory. Flags with no matching row keep the caller's values.
            Select Case UCase(Right(ors.Fields("Item").Value & vbNullString, 5))
                Case "CODE1"
                    bCode1Mandatory = bMandatoryFlag
                Case "CODE2"
                    bCode2Mandatory = bMandatoryFlag
                Case "CODE3"
                    bCode3Mandatory = bMandatoryFlag
                Case "TEXT1"
                    bText1Mandatory = bMandatoryFlag
                Case "TEXT2"
                    bText2Mandatory = bMandatoryFlag
                Case "TEXT3"
                    bText3Mandatory = bMandatoryFlag
            End Select

            ors.MoveNext()
        Loop

        ors.Close()
        ors = Nothing

        Exit Function

ErrHandler:
        ' Returns -1 on failure after logging; flags set before the error remain assigned.
        IsMandatory = -1
        RaiseErrorToEventLog(True)
        If Not ors Is Nothing Then
            If ors.State = ADODB.ObjectStateEnum.adStateOpen Then ors.Close()
            ors = Nothing
        End If
    End Function
	'************************************************************************************
	'Function    - IsUnUsed
	'Purpose     - populates the UICaption values for Dropdowns - Workcode1... 3
	'Inputs      - db connection, type, language
	'Outputs     - bCode1UnUsed, bCode2UnUsed, bCode3UnUsed, bText1UnUsed, bText2UnUsed, bText3UnUsed - pass by reference variables
	'Returns     - 0 if no errors
    Public Function IsUnUsed(ByRef oDBConnection As Object, ByVal sType As String, ByVal sLanguage As String, _
                                   ByRef bCode1UnUsed As Object, ByRef bCode2UnUsed As Object, ByRef bCode3UnUsed As Object, _
                                   ByRef bText1UnUsed As Object, ByRef bText2UnUsed As Object, ByRef bText3UnUsed As Object) As Integer

        Dim sSQL As String
        Dim ors As ADODB.Recordset
        Dim sCodeType As String
        Dim sTextType As String
        Dim bunused As Boolean
        Dim args(1) As Object

        On Error GoTo ErrHandler
        ' As in IsMandatory, sLanguage only guards against an empty argument and is not sent to
        ' the database.
        If Len(sType) = 0 Or Len(sLanguage) = 0 Then Exit Function

        'get the type names
        sCodeType = sType & "Code"
        sTextType = sType & "Text"

        ' Same query shape and parameters as IsMandatory, but it reads the UnUsed column of
        ' TitleDefinition instead of Mandatory.
        sSQL = "SELECT DISTINCT TD.Item, T.UnUsed " & _
            "FROM TitleDefinitionDescription TD WITH (NOLOCK) , TitleDefinition T WITH (NOLOCK)  " & _
            "WHERE TD.Item = T.Item AND TD.TitleDefinitionType = T.TitleDefinitionType " & _
            "AND (TD.TitleDefinitionType = ? OR TD.TitleDefinitionType = ?)"
        args(0) = New Object() {"CodeType", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 30, sCodeType}
        args(1) = New Object() {"TextType", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 30, sTextType}
        ors = MainExecute(oDBConnection, msConnectionString, True, sSQL, args)

        'Process the results
        Do While Not ors.EOF
            ' Numeric non-zero UnUsed values map to True. Zero, null and non-numeric values map to
            ' False, and an out-of-range number raises an overflow that goes to ErrHandler.
            If IsNumeric(ors.Fields("UnUsed").Value) Then
                If CShort(ors.Fields("UnUsed").Value) Then
                    bunused = True
                Else
                    bunused = False
                End If
            Else
                bunused = False
            End If

            ' The upper-cased five-character Item suffix selects which of the six flags receives
            ' this row's value. Other suffixes are ignored.
            Select Case UCase(Right(ors.Fields("Item").Value & vbNullString, 5))
                Case "CODE1"
                    bCode1UnUsed = bunused
                Case "CODE2"
                    bCode2UnUsed = bunused
                Case "CODE3"
                    bCode3UnUsed = bunused
                Case "TEXT1"
                    bText1UnUsed = bunused
                Case "TEXT2"
                    bText2UnUsed = bunused
                Case "TEXT3"
                    bText3UnUsed = bunused
            End Select

            ors.MoveNext()
        Loop

        ors.Close()
        ors = Nothing

        Exit Function

ErrHandler:
        ' Returns -1 after logging and closes the recordset only if it was opened and is still
        ' open.
        IsUnUsed = -1
        RaiseErrorToEventLog(True)
        If Not ors Is Nothing Then
            If ors.State = ADODB.ObjectStateEnum.adStateOpen Then ors.Close()
            ors = Nothing
        End If
    End Function

End Class
End Namespace
