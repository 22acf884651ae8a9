Imports System.Runtime.InteropServices
Imports System.EnterpriseServices
Imports System.Runtime.Serialization.Formatters.Binary
Imports ADODB

Namespace Project
''' <summary>
''' ClassInterfaceType.AutoDual exposes the member order to early-bound COM clients, so adding or
''' reordering public members changes the interface they were built against. The Guid and ProgId
''' keep the COM registration fixed.
''' </summary>
<ComVisible(True), ClassInterface(ClassInterfaceType.AutoDual), Guid("e725c770-11a2-484e-afe7-8f4ebd43e41b"), ProgId("CPProject.CPUDF")> _
Public Class CPUDF
    Inherits DBConnectedObject

    Private Const msOBJECT_NAME = "Albezo.CPProject.CPUDF"

    Private mvarEntity As String
    Private mvarEntityId As String
    ''' <summary>
    ''' Both lists are arrays indexed (row, column) with six rows: 0 item name, 1 field name, 2
    ''' caption, 3 current value, 4 loaded value, 5 field format. For codes, rows 4 and 5 are empty
    ''' strings. Each column is one field.
    ''' </summary>
    Private mvarCodeList As Object
    Private mvarTextList As Object
    Private mvarBillingOfficeId As String
    Private mvarResourceId As String

    ''' <summary>
    ''' When not Nothing, GetCodes and GetTexts reuse these instead of querying field definitions.
    ''' </summary>
    Private mCodeMetaData As Object
    Private mTextMetaData As Object

    ''' <summary>
    ''' Collections keyed by field name, loaded by ValidateMetaData on first use and reused
    ''' afterwards.
    ''' </summary>
    Private mCodeFields As Collection
    Private mTextFields As Collection

    ''' <summary>
    ''' Returns -1 with no Entity, 1 when a recordset cannot be obtained, and 0 on success. Fills
    ''' CodeList; row 3 gets values only when EntityId is set.
    ''' </summary>
    Public Function GetCodes(ByVal oDBConnection As Object) As Integer
        'Populates codes and code values array


        Dim rsTemp As ADODB.Recordset
        Dim vaRetVals() As Object
        Dim vaCodes(,) As Object
        Dim sLOV() As String
        Dim sErrMsg As String
        Dim bFirstItem As Boolean

        On Error GoTo ErrHandler

        'This function needs an Entity defined
        If Len(mvarEntity) = 0 Then
            Return -1
        End If


        'Otherwise, call the GetFieldAttributes procedure,
        'returning all fields with a FieldType of 'Code'

        'Set to Code MetaData
        If Not mCodeMetaData Is Nothing Then
            ' A copy of the cache is used with row 3 cleared, so values loaded for an earlier
            ' entity are not carried into this list.
            vaCodes = CType(mCodeMetaData, Object(,)).Clone()
            For j As Integer = 0 To UBound(vaCodes, 2)
                vaCodes(3, j) = Nothing
            Next
        Else

            ' Starts with one column so the first used field fills column 0. If every field is
            ' unused, that single column stays with all rows Nothing.
            ReDim vaCodes(5, 0)
            bFirstItem = True

            rsTemp = Me.GetFieldAttributes(oDBConnection, mvarEntity, "Code")

            If Not rsTemp Is Nothing Then
                Do While Not rsTemp.EOF
                    'chg 052603
                    'if the field is unused, skip it
                    If rsTemp.Fields("UnUsed").Value = 0 Then
                        If bFirstItem Then
                            bFirstItem = False
                        Else
                            'Insert a new array row if this is not the
                            'first record. Want to have only one
                            'empty row at the end.
                            ReDim Preserve vaCodes(5, UBound(vaCodes, 2) + 1)
                        End If

                        vaCodes(0, UBound(vaCodes, 2)) = rsTemp.Fields("Item").Value
                        vaCodes(1, UBound(vaCodes, 2)) = rsTemp.Fields("Field").Value
                        vaCodes(2, UBound(vaCodes, 2)) = rsTemp.Fields("Caption").Value
                        vaCodes(4, UBound(vaCodes, 2)) = ""
                        vaCodes(5, UBound(vaCodes, 2)) = ""
                    End If
                    rsTemp.MoveNext()
                Loop
            Else
                Return 1
            End If

            If rsTemp.State = ADODB.ObjectStateEnum.adStateOpen Then rsTemp.Close()
            rsTemp = Nothing

            mCodeMetaData = vaCodes
        End If

        'Now, if this class is scoped on a specific entity Id, pull
        'in the values for the UDF Codes.

        If Len(mvarEntityId) <> 0 Then

            rsTemp = Me.GetCodeValues(oDBConnection, mvarEntity)

            If Not rsTemp Is Nothing Then
                Do While Not rsTemp.EOF
                    ' Matching trims both sides, and the first column with the item name wins. The
                    ' Short index limits this to 32768 columns.
                    For i As Short = 0 To UBound(vaCodes, 2)
                        If Trim(vaCodes(0, i)) = Trim(rsTemp.Fields("ItemName").Value) Then
                            vaCodes(3, i) = rsTemp.Fields("UDFCode").Value
                            Exit For
                        End If
                    Next

                    rsTemp.MoveNext()
                Loop
            Else
                Return 1
            End If

            If rsTemp.State = ADODB.ObjectStateEnum.adStateOpen Then rsTemp.Close()
            rsTemp = Nothing

        End If


        rsTemp = Nothing

        mvarCodeList = vaCodes

        GetCodes = 0
        Exit Function

ErrHandler:
        If Not rsTemp Is Nothing Then
            If rsTemp.State = ADODB.ObjectStateEnum.adStateOpen Then rsTemp.Close()
            rsTemp = Nothing
        End If

        GetCodes = 1
        Exit Function

    End Function

    Friend Function GetFieldAttributes(ByVal oDBConnection As Object, ByVal LoadEntity As String, ByVal Field As String) As ADODB.Recordset
        Dim rsTemp As ADODB.Recordset
        Dim vaArgs(4) As Object

        ' Task assignments use the Task field definitions; the comparison ignores case.
        If LCase(LoadEntity) = "taskassignment" Then
            LoadEntity = "Task"
        End If

        'Create an argument array for the calling of the meta data procedure
        vaArgs(0) = New Object() {"Entity", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, Len(LoadEntity), LoadEntity}
        ' Each argument array is name, ADO type, direction, size and value; text sizes come from
        ' Len of the value.
        vaArgs(1) = New Object() {"Field", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, Len(Field), Field} 'NEW CHANGE 7/22/02
        ' Captions are always requested in language "E".
        vaArgs(2) = New Object() {"Language", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 1, "E"}
        vaArgs(3) = New Object() {"ITDFlag", ADODB.DataTypeEnum.adBoolean, ADODB.ParameterDirectionEnum.adParamInput, Nothing, 0}
        vaArgs(4) = New Object() {"@ResourceId", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, Nothing, VB2SQLString(mvarResourceId)}

        ' Returns Nothing when no recordset comes back, since the function result is only assigned
        ' below.
        rsTemp = MainExecuteSP(oDBConnection, msConnectionString, True, "GetFieldAttributes", New Object() {vaArgs})

        If Not rsTemp Is Nothing Then
            GetFieldAttributes = rsTemp
        End If

        rsTemp = Nothing
    End Function

    ''' <summary>
    ''' Same return codes as GetCodes, except that a missing value recordset still returns 0 with
    ''' only the metadata filled.
    ''' </summary>
    Public Function GetTexts(ByVal oDBConnection As Object) As Integer
        'Populates text field values array

        Dim rsTemp As ADODB.Recordset
        Dim vaText(,) As Object 'Array with 6 elements (columns)
        Dim vaNewRow(5) As Object
        Dim sErrMsg As String
        Dim bFirstItem As Boolean

        On Error GoTo ErrHandler

        'Same business rules apply for text fields.

        'This function needs an Entity defined
        If Len(mvarEntity) = 0 Then
            Return -1
        End If


        If Not mTextMetaData Is Nothing Then
            vaText = CType(mTextMetaData, Object(,)).Clone()
            For j As Integer = 0 To UBound(vaText, 2)
                vaText(3, j) = Nothing
                vaText(4, j) = Nothing
            Next
        Else

            ReDim vaText(5, 0)
            bFirstItem = True

            rsTemp = Me.GetFieldAttributes(oDBConnection, mvarEntity, "Text")

            If Not rsTemp Is Nothing Then
                Do While Not rsTemp.EOF

                    'chg 052603
                    If rsTemp.Fields("UnUsed").Value = 0 Then
                        If bFirstItem Then
                            bFirstItem = False
                        Else
                            'Insert a new array row if this is not the
                            'first record. Want to have only one
                            'empty row at the end.
                            ReDim Preserve vaText(5, UBound(vaText, 2) + 1)
                        End If

                        vaText(0, UBound(vaText, 2)) = rsTemp.Fields("Item").Value
                        vaText(1, UBound(vaText, 2)) = rsTemp.Fields("Field").Value
                        vaText(2, UBound(vaText, 2)) = rsTemp.Fields("Caption").Value
                        ' Row 5 holds the format the value loop dispatches on: 2 text, 3 number, 4
                        ' date, matching the UDFText, UDFNumber and UDFDate columns. Other formats
                        ' never receive a value.
                        vaText(5, UBound(vaText, 2)) = rsTemp.Fields("FieldFormat").Value
                    End If
                    rsTemp.MoveNext()
                Loop
            Else
                Return 1
            End If

            If rsTemp.State = ADODB.ObjectStateEnum.adStateOpen Then rsTemp.Close()
            rsTemp = Nothing

            mTextMetaData = vaText
        End If

        'Now, if this class is scoped on a specific entity Id, pull
        'in the values for the UDF Texts.

        'At this point, EntityId should be the unique instance
        'of Entity, e.g. a specific project, person, eb, task etc.
        'that is going to be loading templates against
        If Len(mvarEntityId) <> 0 Then

            rsTemp = Me.GetTextValues(oDBConnection, mvarEntity)

            If Not rsTemp Is Nothing Then
                Do While Not rsTemp.EOF

                    For i As Short = 0 To UBound(vaText, 2)
                        If Trim(vaText(0, i)) = Trim(rsTemp.Fields("ItemName").Value) Then
                            Select Case vaText(5, i)
                                'Probably only a text string or a memo
                                Case 2
                                    ' A value is copied only when the stored format matches the
                                    ' definition and is not null. Rows 3 and 4 both get it, so row
                                    ' 4 keeps the loaded value if row 3 is changed.
                                    If (rsTemp.Fields("FieldFormat").Value = 2) And Not IsDBNull(rsTemp.Fields("UDFText").Value) Then
                                        vaText(3, i) = rsTemp.Fields("UDFText").Value
                                        vaText(4, i) = rsTemp.Fields("UDFText").Value
                                    End If
                                    Exit For
                                Case 3
                                    If (rsTemp.Fields("FieldFormat").Value = 3) And Not IsDBNull(rsTemp.Fields("UDFNumber").Value) Then
                                        vaText(3, i) = rsTemp.Fields("UDFNumber").Value
                                        vaText(4, i) = rsTemp.Fields("UDFNumber").Value
                                    End If
                                    Exit For
                                Case 4
                                    If (rsTemp.Fields("FieldFormat").Value = 4) And Not IsDBNull(rsTemp.Fields("UDFDate").Value) Then
                                        vaText(3, i) = rsTemp.Fields("UDFDate").Value
                                        vaText(4, i) = rsTemp.Fields("UDFDate").Value
                                    End If
                                    Exit For
                            End Select
                        End If
                    Next

                    rsTemp.MoveNext()
                Loop


            End If

        End If

        If Not rsTemp Is Nothing Then
            If rsTemp.State = ADODB.ObjectStateEnum.adStateOpen Then rsTemp.Close()
        End If

        mvarTextList = vaText

        GetTexts = 0
        Exit Function

ErrHandler:
        If Not rsTemp Is Nothing Then
            If rsTemp.State = ADODB.ObjectStateEnum.adStateOpen Then rsTemp.Close()
        End If

        GetTexts = 1
        Exit Function
    End Function

    Private Function GetTextValues(ByVal oDBConnection As Object, ByVal LoadEntity As String) As ADODB.Recordset
        Dim rsTemp As ADODB.Recordset
        Dim vaRetVals() As Object
        Dim sQuery As String = String.Empty
        Dim vaArgs(1) As Object

        'Create a SQL with parameters statement to read this
        'entity's text values.

        sQuery = "SELECT ItemName, UDFText, UDFNumber, UDFDate, FieldFormat FROM dbo.FT_GetUDFValues(?,?) WHERE UDFCode IS NULL"

        'Create an argument array for the query parameters
        vaArgs(0) = New Object() {"Entity", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, Len(LoadEntity), LoadEntity}
        ' UDFCode IS NULL keeps code values out, leaving only text, number and date values. Entity
        ' and id are bound to the two ? parameters in this order.
        vaArgs(1) = New Object() {"EntityId", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, Nothing, VB2SQLString(mvarEntityId)}

        rsTemp = MainExecute(oDBConnection, msConnectionString, True, sQuery, New Object() {vaArgs})

        If Not rsTemp Is Nothing Then
            GetTextValues = rsTemp
        End If


        rsTemp = Nothing
    End Function

    Private Function GetCodeValues(ByVal oDBConnection As Object, ByVal LoadEntity As String) As ADODB.Recordset
        Dim rsTemp As ADODB.Recordset
        Dim vaRetVals() As Object
        Dim sQuery As String
        Dim vaArgs(1) As Object

        vaArgs(0) = New Object() {"Entity", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, Len(LoadEntity), LoadEntity}
        vaArgs(1) = New Object() {"EntityId", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, Nothing, VB2SQLString(mvarEntityId)}

        ' Gives the stored code values that GetCodes matches by ItemName.
        rsTemp = MainExecuteSP(oDBConnection, msConnectionString, True, "GetUDFValues", New Object() {vaArgs})

        If Not rsTemp Is Nothing Then
            GetCodeValues = rsTemp
        End If

        rsTemp = Nothing
    End Function

    ''' <summary>
    ''' Returns 0 when every field passes. Otherwise it returns the first nonzero ValidateFields
    ''' result, with sErrMsg set to that field's name. A code failure returns at once and skips the
    ''' text checks.
    ''' </summary>
    Public Function ValidateMetaData(ByVal oDBConnection As Object, Optional ByRef sErrMsg As String = "") As Integer

        Dim iRetVal2 As Integer
        Dim oMetaDataUDF As CPMetadata
        Dim cFields As Collection
        Dim i As Short
        Dim vTextVal As Object
        Dim vOldTextVal As Object


        oMetaDataUDF = Nothing
        vTextVal = Nothing
        If IsArray(mvarCodeList) = True Then
            ' Only the six-row layout produced by GetCodes is validated; an array of any other
            ' shape is skipped.
            If UBound(mvarCodeList, 1) = 5 Then
                'Does a UDF meta data collection exists with this class. If not,
                'create one to do the validation.
                If mCodeFields Is Nothing Then
                    'Create an instance of a meta data class
                    oMetaDataUDF = New CPMetadata

                    'Get the collection of objects for each item
                    cFields = oMetaDataUDF.GetUDFFieldAttributes(oDBConnection, mvarEntity, "Code", mvarBillingOfficeId)
                    mCodeFields = cFields
                Else
                    cFields = mCodeFields
                End If

                If Not cFields Is Nothing Then

                    'Now loop through the list of code values
                    For i = 0 To UBound(mvarCodeList, 2)
                        'Assign the UDF field name the last field name in the
                        'collection which is being called
                        If Not IsNothing(mvarCodeList(1, i)) Then
                            'Make sure the collection has an item with this key
                            If cFields.Contains(mvarCodeList(1, i)) Then oMetaDataUDF = cFields.Item(mvarCodeList(1, i)) Else oMetaDataUDF = Nothing

                            If Not (oMetaDataUDF Is Nothing) Then
                                iRetVal2 = oMetaDataUDF.ValidateFields(mvarCodeList(3, i), False)

                                If iRetVal2 <> 0 Then
                                    ValidateMetaData = iRetVal2
                                    sErrMsg = oMetaDataUDF.Field
                                    GoTo NextValue
                                End If
                            End If
                        End If
                    Next
                End If

                oMetaDataUDF = Nothing
                cFields = Nothing

            End If

        End If

        'Now check the text values
        If IsArray(mvarTextList) = True Then
            If UBound(mvarTextList, 1) = 5 Then
                'Does a UDF meta data collection exists with this class. If not,
                'create one to do the validation.
                If mTextFields Is Nothing Then
                    'Create an instance of a meta data class
                    oMetaDataUDF = New CPMetadata

                    'Get the collection of objects for each item
                    cFields = oMetaDataUDF.GetUDFFieldAttributes(oDBConnection, mvarEntity, "Text", mvarBillingOfficeId)
                    mTextFields = cFields
                Else
                    cFields = mTextFields
                End If

                If Not cFields Is Nothing Then

                    'Now loop through the list of text values
                    For i = 0 To UBound(mvarTextList, 2)
                        'Assign the UDF field name the last field name in the
                        'collection which is being called
                        vTextVal = ""
                        ' Number and date rows are converted before validation, and blank values
                        ' stay "". CDec and CDate throw on text that is not a number or date.
                        ' ValidateTextFormat reports such rows without throwing.
                        Select Case mvarTextList(5, i)
                            Case 3
                                If Len(Trim(mvarTextList(3, i))) > 0 Then
                                    vTextVal = CDec(mvarTextList(3, i))
                                End If
                                If Len(Trim(mvarTextList(4, i))) > 0 Then
                                    vOldTextVal = CDec(mvarTextList(4, i))
                                End If
                            Case 4
                                If Len(Trim(mvarTextList(3, i))) > 0 Then
                                    vTextVal = CDate(mvarTextList(3, i))
                                End If
                                If Len(Trim(mvarTextList(4, i))) > 0 Then
                                    vOldTextVal = CDate(mvarTextList(4, i))
                                End If
                            Case Else
                                vTextVal = CStr(mvarTextList(3, i))
                                vOldTextVal = CStr(mvarTextList(4, i)) 'Don't really do anything with this
                        End Select


                        If Not IsNothing(mvarTextList(1, i)) Then
                            'Make sure the collection has an item with this key

                            If cFields.Contains(mvarTextList(1, i)) Then oMetaDataUDF = cFields.Item(mvarTextList(1, i)) Else oMetaDataUDF = Nothing

                            If Not (oMetaDataUDF Is Nothing) Then
                                'Validate the text fields (no values)
                                iRetVal2 = oMetaDataUDF.ValidateFields(vTextVal, False)

                                If iRetVal2 <> 0 Then
                                    ValidateMetaData = iRetVal2
                                    sErrMsg = oMetaDataUDF.Field
                                    Exit For
                                End If
                            End If
                        End If
                    Next
                End If

            End If

        End If

        If iRetVal2 <> 0 Then
            sErrMsg = oMetaDataUDF.Field
        End If

        oMetaDataUDF = Nothing
        cFields = Nothing

        ValidateMetaData = iRetVal2

NextValue:
    End Function

    ''' <summary>
    ''' Checks only nonblank row 3 values of format 3 (IsNumeric) and format 4 (IsDate). It stops at
    ''' the first failure and returns False with sErrField set to that field's caption, not its
    ''' field name.
    ''' </summary>
    Public Function ValidateTextFormat(Optional ByRef sErrField As String = "") As Boolean
        Dim bRetVal As Boolean
        Dim i As Short

        'Number checks to be done separate

        'Client side date and numeric validation could be done for the UDFs
        'here in this class

        bRetVal = True

        If IsArray(mvarTextList) = True Then
            If UBound(mvarTextList, 1) > 4 Then
                For i = 0 To UBound(mvarTextList, 2)
                    If Len(Trim(mvarTextList(3, i))) > 0 Then
                        Select Case mvarTextList(5, i)
                            'Probably only a text string or a memo
                            Case 1
                                'Dont do anything. No validation here
                            Case 3
                                ' IsNumeric, IsDate, CDec and CDate all follow the current
                                ' culture, so this check and the conversion in ValidateMetaData
                                ' agree on the same thread.
                                If Not IsNumeric(mvarTextList(3, i)) Then
                                    bRetVal = False
                                    Exit For
                                End If
                            Case 4
                                If Not IsDate(mvarTextList(3, i)) Then
                                    bRetVal = False
                                    Exit For
                                End If
                        End Select
                    End If
                Next
            End If

        End If

        ' i still points at the failing column only because the loop was left by Exit For.
        If Not bRetVal Then sErrField = mvarTextList(2, i)

        ValidateTextFormat = bRetVal
    End Function


    Public Property ResourceId() As String
        Get
            ResourceId = mvarResourceId
        End Get
        Set(ByVal Value As String)
            mvarResourceId = Value
        End Set
    End Property

    ''' <summary>
    ''' Passed to the field collection load in ValidateMetaData.
    ''' </summary>
    Public Property BillingOfficeId() As String
        Get
            BillingOfficeId = mvarBillingOfficeId
        End Get
        Set(ByVal Value As String)
            mvarBillingOfficeId = Value
        End Set
    End Property

    Public Property TextList() As Object
        Get
            If IsReference(mvarTextList) Then
                TextList = mvarTextList
            Else
                TextList = mvarTextList
            End If
        End Get
        Set(ByVal Value As Object)
            If IsReference(Value) And Not (TypeOf Value Is String) Then
                mvarTextList = Value
            Else
                mvarTextList = Value
            End If
        End Set
    End Property

    Public Property CodeList() As Object
        Get
            If IsReference(mvarCodeList) Then
                CodeList = mvarCodeList
            Else
                CodeList = mvarCodeList
            End If
        End Get
        Set(ByVal Value As Object)
            If IsReference(Value) And Not (TypeOf Value Is String) Then
                mvarCodeList = Value
            Else
                mvarCodeList = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Setting these seeds the cache so GetCodes and GetTexts skip the metadata query; setting
    ''' Nothing forces a reload.
    ''' </summary>
    Public Property CodeMetaData() As Object
        Get
            CodeMetaData = mCodeMetaData
        End Get
        Set(ByVal Value As Object)
            mCodeMetaData = Value
        End Set
    End Property

    Public Property TextMetaData() As Object
        Get
            TextMetaData = mTextMetaData
        End Get
        Set(ByVal Value As Object)
            mTextMetaData = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting these lets ValidateMetaData skip loading the field collections; setting Nothing
    ''' forces a reload.
    ''' </summary>
    Public Property CodeFields() As Collection
        Get
            CodeFields = mCodeFields
        End Get
        Set(ByVal Value As Collection)
            mCodeFields = Value
        End Set
    End Property

    Public Property TextFields() As Collection
        Get
            TextFields = mTextFields
        End Get
        Set(ByVal Value As Collection)
            mTextFields = Value
        End Set
    End Property


    ''' <summary>
    ''' An empty EntityId makes GetCodes and GetTexts load only field definitions, without values.
    ''' </summary>
    Public Property EntityId() As String
        Get
            EntityId = mvarEntityId
        End Get
        Set(ByVal Value As String)
            mvarEntityId = Value
        End Set
    End Property

    ''' <summary>
    ''' Changing Entity does not clear the cached metadata or field collections.
    ''' </summary>
    Public Property Entity() As String
        Get
            Entity = mvarEntity
        End Get
        Set(ByVal Value As String)
            mvarEntity = Value
        End Set
    End Property

End Class
End Namespace
