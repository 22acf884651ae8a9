Imports Albezo.Base.UIBase
Imports Albezo.Base.BusinessBase
Imports Albezo.CommonServices
Imports System.IO
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Reflection

''' <summary>
''' Helper/Utility class for COM object 
''' </summary>
''' <remarks></remarks>
<System.Runtime.InteropServices.ComVisibleAttribute(False)> _
Public Class COMUtility

    ''' <summary>
    ''' Unbraced form, matching Guid.ToString output, for string comparison in ValidatedId.
    ''' </summary>
    Public Const NullId_Value = "00000000-0000-0000-0000-000000000000" 'SOC BG-22-590
    ''' <summary>
    ''' Braced upper-case form, the same as FormatGuid and IsValidId produce.
    ''' </summary>
    Public Const NullId = "{00000000-0000-0000-0000-000000000000}"

    ''' <summary>
    ''' The class has only shared members, and the private constructor prevents instances.
    ''' </summary>
    Private Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' convert Guid string to Guid type object
    ''' </summary>
    ''' <param name="sId"></param>
    ''' <param name="bRetDBNull"></param>
    ''' <returns>return System.Guid.Empty string value</returns>
    ''' <remarks></remarks>
    Public Shared Function String2Guid(ByVal sId As String, _
                                       Optional ByVal bRetDBNull As Boolean = False) As Object
        Dim oReturn As Object = System.Guid.Empty
        Try
            If bRetDBNull Then
                oReturn = System.DBNull.Value
            Else
                oReturn = System.Guid.Empty
            End If
            ' Len(Nothing) is 0, so blank input returns the default. Unparsable text also
            ' leaves the default, because the exception is swallowed.
            If (Len(sId)) > 0 Then
                oReturn = New System.Guid(sId)
            End If
        Catch ex As Exception
        End Try
        Return oReturn
    End Function

    ''' <summary>
    ''' convert Guid to Guid string
    ''' </summary>
    ''' <param name="id"></param>
    ''' <returns>return {GUID}</returns>
    ''' <remarks></remarks>
    Public Shared Function Guid2String(ByVal id As System.Guid) As String
        ' The result is braced and upper case.
        Return FormatGuid(id)
    End Function

    ''' <summary>
    ''' convert empty to null or nothing value
    ''' </summary>
    ''' <param name="vObj">Data to convert</param>
    ''' <param name="dataType">DataType for conversion</param>
    ''' <param name="iRetType">Return type: Return Empty string, NullId (0000...) string or NullId Guid</param>
    ''' <param name="sClientCulture">Client Locale option</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Empty2Nothing(ByVal vObj As Object, _
                                         ByVal dataType As DbType, _
                                         Optional ByVal iRetType As CPRetType = CPRetType.ReturnNothing, _
                                         Optional ByVal sClientCulture As String = "") As Object

        Dim value As Object = Nothing

        ' The starting value is what blank input returns: Nothing, DBNull or "" depending on
        ' iRetType.
        Select Case iRetType
            Case CPRetType.ReturnDBNull
                value = System.DBNull.Value
            Case CPRetType.ReturnForXMLNode
                value = String.Empty
            Case Else
                value = Nothing
        End Select

        ' Nothing and DBNull are tested before the String conversion, and an Identity is
        ' excluded before it, so none of them reaches CType. Any other value with no String
        ' conversion throws InvalidCastException here, and it is not caught.
        If Not IsNothing(vObj) AndAlso Not IsDBNull(vObj) AndAlso Not TypeOf vObj Is Albezo.CommonServices.DataTypes.Identity AndAlso CType(vObj, String) <> String.Empty Then

            Select Case dataType

                Case DbType.Boolean
                    value = CType(vObj, Boolean)

                Case DbType.Date, DbType.DateTime
                    'Conversions are handled by convertToServerCulture
                    value = convertToServerCulture(vObj, dataType, iRetType, sClientCulture)

                Case DbType.Double
                    value = convertToServerCulture(vObj, dataType, iRetType, sClientCulture)

                Case DbType.Decimal
                    value = convertToServerCulture(vObj, dataType, iRetType, sClientCulture)

                Case DbType.Int16
                    ' Int16 input is returned as a 32-bit Integer.
                    value = CType(vObj, Integer)

                Case DbType.Int32
                    value = CType(vObj, Integer)

                Case DbType.String
                    value = vObj

                ' A Guid comes back as a braced upper-case string, not as a Guid, and the null
                ' Guid is accepted. Unparsable text leaves the default chosen by iRetType.
                Case DbType.Guid
                    Dim sObj = CType(vObj, String)
                    If IsValidId(sObj, True) Then
                        vObj = sObj
                        value = vObj
                    End If

                Case Else
                    value = vObj

            End Select

        Else
            ' An Identity passes through unchanged whatever iRetType asks for.
            If TypeOf vObj Is Albezo.CommonServices.DataTypes.Identity Then

                value = vObj

            ElseIf iRetType = CPRetType.ReturnDataTypeMini Then

                value = Empty2DataTypeMini(vObj, dataType)

            End If
        End If

        Return value

    End Function

    ''' <summary>
    ''' convert value on client locale to server locale
    ''' </summary>
    ''' <param name="vObj">Data to convert</param>
    ''' <param name="dataType">DataType for conversion</param>
    ''' <param name="iRetType">Return type: Return Empty string, NullId (0000...) string or NullId Guid</param>
    ''' <param name="sClientCulture">Client Locale option</param> 
    ''' <returns>server locale value</returns>
    ''' <remarks></remarks>
    Public Shared Function convertToServerCulture(ByVal vObj As Object, _
                                         ByVal dataType As DbType, _
                                         Optional ByVal iRetType As CPRetType = CPRetType.ReturnNothing, _
                                         Optional ByVal sClientCulture As String = "") As Object

        Dim value As Object = Nothing
        Dim clientCultureInfo As System.Globalization.CultureInfo

        ' An empty culture name means the text is already in the thread culture. An unknown
        ' culture name throws CultureNotFoundException, which is not caught.
        If sClientCulture = "" Then
            clientCultureInfo = System.Threading.Thread.CurrentThread.CurrentCulture
        Else
            clientCultureInfo = New System.Globalization.CultureInfo(sClientCulture)
        End If

        Select Case iRetType
            Case CPRetType.ReturnDBNull
                value = System.DBNull.Value
            Case CPRetType.ReturnForXMLNode
                value = String.Empty
            Case Else
                value = Nothing
        End Select

        If Not IsNothing(vObj) AndAlso Not IsDBNull(vObj) AndAlso Not TypeOf vObj Is Albezo.CommonServices.DataTypes.Identity AndAlso CType(vObj, String) <> String.Empty Then

            Select Case dataType

                ' The value is parsed in the client culture, formatted in the thread culture
                ' and parsed again. For example, client "de-DE" text "1,5" on an "en-US"
                ' thread becomes 1.5.
                Case DbType.Date, DbType.DateTime
                    value = CDate(System.Convert.ToDateTime(vObj, clientCultureInfo).ToString(System.Threading.Thread.CurrentThread.CurrentCulture))

                Case DbType.Double
                    value = CType(System.Convert.ToDouble(vObj, clientCultureInfo).ToString(System.Threading.Thread.CurrentThread.CurrentCulture), Double)

                Case DbType.Decimal
                    value = CType(System.Convert.ToDecimal(vObj, clientCultureInfo).ToString(System.Threading.Thread.CurrentThread.CurrentCulture), Decimal)

                Case Else
                    value = vObj

            End Select

        Else

            If iRetType = CPRetType.ReturnDataTypeMini Then

                value = Empty2DataTypeMini(vObj, dataType)

            End If
        End If

        Return value

    End Function

    ''' <summary>
    ''' Convert null Guid or string of null Guid or empty String ("") into an instance of Identity type 
    ''' with empty Guid string 
    ''' </summary>
    ''' <param name="value">Guid string value</param>
    ''' <returns>Instance of Identity type</returns>
    ''' <remarks></remarks>
    Public Shared Function Empty2IdentityField(ByVal value As String) As Object
        Dim id As Object
        ' IsValidId rejects the null Guid here. That value, and any unparsable text, becomes
        ' an identity holding Guid.Empty.
        If IsValidId(value) Then
            id = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of Guid)(New Guid(value))
        Else
            id = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of Guid)(New Guid(COMUtility.NullId))
        End If

        Return id
    End Function

    ''' <summary>
    ''' Convert null Guid or string of null Guid or empty String ("") into an instance of Identity type 
    ''' with nullable Guid string 
    ''' </summary>
    ''' <param name="value">Guid string value</param>
    ''' <returns>Instance of Identity type</returns>
    ''' <remarks></remarks>
    Public Shared Function Empty2IdentityFieldNullable(ByVal value As String) As Object
        Dim id As Object
        ' The null Guid and unparsable text both become an identity holding a null value.
        If IsValidId(value) Then
            id = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of Guid?)(New Guid?(New Guid(value)))
        Else
            id = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of Guid?)(Nothing)
        End If

        Return id
    End Function

    ''' <summary>
    ''' Convert Empty value into an instance of Identity type 
    ''' with null Guid value 
    ''' </summary>
    ''' <param name="value">null Guid string value</param>
    ''' <returns>Instance of Identity type</returns>
    ''' <remarks></remarks>
    Public Shared Function Empty2CodeField(ByVal value As String) As Object
        Return New Albezo.CommonServices.BO.DataTypes.IdentityField(Of String)(value)
    End Function

    ''' <summary>
    ''' Convert Empty value into an instance of Identity type 
    ''' with null integer value 
    ''' </summary>
    ''' <param name="value">null Guid string value</param>
    ''' <returns>Instance of Identity type</returns>
    ''' <remarks></remarks>
    Public Shared Function Empty2KeyField(ByVal value As Integer) As Object
        Return New Albezo.CommonServices.BO.DataTypes.IdentityField(Of Integer)(value)
    End Function
    ''' <summary>
    ''' Convert Empty value into an instance of Identity type 
    ''' with nullable integer value 
    ''' </summary>
    ''' <param name="value">null Guid string value</param>
    ''' <returns>Instance of Identity type</returns>
    ''' <remarks></remarks>
    Public Shared Function Empty2KeyFieldNullable(ByVal value As Integer) As Object
        Dim result As Object

        ' For an Integer, Nothing equals 0. So 0 yields an identity holding null, while any
        ' other value, negatives included, keeps the number.
        If value <> Nothing Then
            result = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of System.Nullable(Of Integer))(value)
        Else
            result = New Albezo.CommonServices.BO.DataTypes.IdentityField(Of System.Nullable(Of Integer))(Nothing)
        End If

        Return result
    End Function

    ''' <summary>
    ''' null or empty data to the minimum equivalent of the given data type
    ''' 
    ''' 'SOC - BG-22-590
    ''' Guid Types have default values of "00000000-0000-0000-0000-000000000000".
    ''' "00000000-0000-0000-0000-000000000000" = ""
    ''' </summary>
    ''' <param name="vObj">Data to convert</param>
    ''' <param name="dataType">Nullable Data type</param>
    ''' <remarks></remarks>
    Public Shared Function Empty2DataTypeMini(ByVal vObj As Object, _
                                              ByVal dataType As DbType, Optional ByVal returnNullId As CPEmptyGuidType = CPEmptyGuidType.ReturnEmptyString) As Object

        Dim value As Object

        ' Blank means Nothing, DBNull or "". The String conversion runs last so it never sees
        ' Nothing or DBNull.
        If IsNothing(vObj) OrElse IsDBNull(vObj) OrElse CType(vObj, String) = String.Empty Then

            Select Case dataType

                Case DbType.Boolean
                    value = False

                Case DbType.Date, DbType.DateTime
                    value = Date.MinValue

                Case DbType.Byte, DbType.Currency, DbType.Decimal, DbType.Double
                    ' The boxed zero is an Integer for every numeric type listed. Callers
                    ' unboxing to Double or Decimal need a conversion rather than DirectCast.
                    value = 0

                Case DbType.Guid
                    Select Case returnNullId
                        Case CPEmptyGuidType.ReturnEmptyString
                            value = String.Empty
                        Case CPEmptyGuidType.ReturnNullIdString
                            value = FormatGuid(System.Guid.Empty)
                        Case CPEmptyGuidType.ReturnNullIdGuid
                            value = System.Guid.Empty
                        Case CPEmptyGuidType.ReturnDBNull
                            value = System.DBNull.Value
                        Case Else
                            value = Nothing
                    End Select

                Case DbType.Int16, DbType.Int32, DbType.Int64
                    value = 0

                Case DbType.AnsiString, DbType.String
                    value = String.Empty

                ' Types not listed return the input unchanged, so a DBNull or Nothing input
                ' comes back as it was.
                Case Else
                    value = vObj
            End Select
        Else
            value = vObj
        End If

        Return value
    End Function

    ''' <summary>
    ''' Convert specified value into equivalent DBNull type
    ''' </summary>
    ''' <param name="sValue">String to convert</param>
    ''' <returns>Return DBNull type of the input string value</returns>
    ''' <remarks></remarks>
    Public Shared Function String2DBNull(ByVal sValue As String) As Object
        ' Nothing and "" become DBNull; every other string comes back unchanged.
        Return Empty2Nothing(sValue, DbType.String, CPRetType.ReturnDBNull)
    End Function

    ''' <summary>
    ''' Convert specified value into equivalent DBNull type
    ''' </summary>
    ''' <param name="oConvert">String to convert</param>
    ''' <returns>Return DBNull type of the input string value</returns>
    ''' <remarks></remarks>
    Public Shared Function DBNull2Nothing(ByVal oConvert As String) As String
        Dim sOutput As String = Nothing
        Dim sTmpData As String

        If oConvert Is Nothing OrElse IsDBNull(oConvert) Then Return sOutput
        ' The string is trimmed; Nothing stays Nothing.
        sTmpData = Trim(oConvert)

        sOutput = sTmpData

        Return sOutput
    End Function

    ''' <summary>
    ''' Convert specified value into equivalent DBNull type
    ''' </summary>
    ''' <param name="oConvert">String to convert</param>
    ''' <returns>Return DBNull type of the input string value</returns>
    ''' <remarks></remarks>
    Public Shared Function DBNull2Nothing(ByVal oConvert As Boolean) As Boolean
        Dim oTmpData As Boolean = False
        If IsDBNull(oConvert) Then Return oTmpData

        oTmpData = oConvert

        Return oTmpData

    End Function

    ''' <summary>
    ''' Convert specified value into equivalent DBNull type
    ''' </summary>
    ''' <param name="oConvert">String to convert</param>
    ''' <returns>Return DBNull type of the input string value</returns>
    ''' <remarks></remarks>
    Public Shared Function DBNull2Nothing(ByVal oConvert As Date) As Date
        Dim oTmpData As Date = Date.MinValue
        If IsDBNull(oConvert) Then Return oTmpData

        oTmpData = FormatDateTime(oConvert, DateFormat.GeneralDate)
        Return oTmpData

    End Function

    ''' <summary>
    ''' Convert specified value into equivalent DBNull type
    ''' </summary>
    ''' <param name="oConvert">String to convert</param>
    ''' <returns>Return DBNull type of the input string value</returns>
    ''' <remarks></remarks>
    Public Shared Function DBNull2Nothing(ByVal oConvert As System.Guid) As String
        Dim oTmpData As String = Nothing
        If IsDBNull(oConvert) Then Return oTmpData

        oTmpData = FormatGuid(oConvert)
        Return oTmpData

    End Function

    ''' <summary>
    ''' Convert specified value into equivalent DBNull type
    ''' </summary>
    ''' <param name="oConvert">String to convert</param>
    ''' <returns>Return DBNull type of the input string value</returns>
    ''' <remarks></remarks>
    Public Shared Function DBNull2Nothing(ByVal oConvert As Object) As Object
        Dim oTmpData As Object = Nothing
        If (oConvert Is Nothing) OrElse IsDBNull(oConvert) Then Return oTmpData

        oTmpData = oConvert
        Return oTmpData

    End Function
    ''' <summary>
    ''' Converts a typed DBNull to an empty representation of the same type.
    ''' The types supported are limited to string, date, Guid and integer.
    ''' </summary>
    ''' <param name="vObj">The object containing the DBNull</param>
    ''' <param name="dataType">The Type of the DBNull to convert into</param>
    ''' <returns>A zero quivalent value for the type specified</returns>
    ''' 
    Public Shared Function DBNull2Empty(ByVal vObj As Object, _
                                         Optional ByVal dataType As DbType = DbType.String) As Object
        Try
            Select Case dataType
                Case DbType.Boolean
                    If IsDBNull(vObj) Then Return False
                    Return CType(vObj, Boolean)

                Case DbType.Date, DbType.DateTime
                    If IsDBNull(vObj) Then Return Date.MinValue
                    Return CType(vObj, Date)

                Case DbType.Double
                    If IsDBNull(vObj) Then Return 0
                    Return CType(vObj, Double)

                Case DbType.Decimal
                    If IsDBNull(vObj) Then Return 0
                    Return CType(vObj, Decimal)

                Case DbType.Guid
                    If IsDBNull(vObj) Then Return String.Empty
                    ' A Guid is returned as a braced upper-case string, with the null Guid
                    ' allowed. Unparsable text gives "".
                    Return ValidatedId(vObj.ToString, True, False)

                Case DbType.Int16
                    If IsDBNull(vObj) Then Return 0
                    Return CType(vObj, Integer)

                Case DbType.Int32
                    If IsDBNull(vObj) Then Return 0
                    Return CType(vObj, Integer)

                Case Else
                    If IsDBNull(vObj) Or vObj Is Nothing Then
                        Return String.Empty
                    Else
                        Return Trim(vObj.ToString)
                    End If
            End Select
        Catch ex As Exception
            ' Any conversion failure, including a Nothing value for Guid, returns Nothing
            ' rather than the empty value for the type.
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Validate Guid string value
    ''' </summary>
    ''' <param name="sId">Guid string to validate</param>
    ''' <param name="allowNullId">Indicator for validation of null Guid. If treu, allow 
    ''' null Guid value to be vaild</param>
    ''' <returns>return True if sId is valid; otherwise false</returns>
    ''' <remarks></remarks>
    Public Shared Function IsValidId(ByRef sId As String, Optional ByVal allowNullId As Boolean = False) As Boolean
        Dim bRet As Boolean = False
        Dim theId As System.Guid
        If sId Is Nothing Then Return bRet

        If Len(sId) > 0 Then
            Try
                theId = New System.Guid(sId)
                ' The null Guid passes only when allowNullId is True.
                If allowNullId Or theId <> System.Guid.Empty Then
                    ' sId is ByRef. On success the caller's string is rewritten in braced
                    ' upper case.
                    sId = "{" & theId.ToString.ToUpper & "}"
                    bRet = True
                End If
            Catch ex As Exception
                bRet = False
            End Try
        End If
        Return bRet
    End Function

    ''' <summary>
    ''' Get Guid string with curly brackets 
    ''' </summary>
    ''' <param name="sId">ID string</param>
    ''' <param name="allowNullId">true: allow to have null guid value</param>
    ''' <param name="useRef">when useRef is true, set the new formatted Id value to sId.</param>
    ''' <returns>Guid string in {} format</returns>
    ''' <remarks></remarks>
    Public Shared Function ValidatedId(ByRef sId As String, Optional ByVal allowNullId As Boolean = False, Optional ByVal useRef As Boolean = False) As String
        Dim sFormat As String = String.Empty
        Dim theId As Guid
        Try
            theId = New System.Guid(sId)
            ' NullId_Value is in the unbraced form that Guid.ToString produces, so the null
            ' Guid is rejected here unless allowNullId is True.
            If allowNullId Or theId.ToString <> COMUtility.NullId_Value Then
                sFormat = "{" & UCase(theId.ToString) & "}"
            End If
        Catch ex As Exception
            sFormat = String.Empty
        Finally
            ' With useRef set, the caller's sId is overwritten even on failure, in which case
            ' it becomes "".
            If useRef = True Then sId = sFormat
            theId = System.Guid.Empty
        End Try
        Return sFormat
    End Function

    ''' <summary>
    ''' Get Guid string with curly brackets 
    ''' </summary>
    ''' <param name="id">Guid string</param>
    ''' <param name="returnLower">true: return lower case</param>
    ''' <returns>Guid string</returns>
    ''' <remarks></remarks>
    Public Shared Function FormatGuid(ByVal id As String, Optional ByVal returnLower As Boolean = False) As String

        Try
            Return FormatGuid(New Guid(id), returnLower)
        Catch ex As Exception
            ' Unparsable text and Nothing both give "".
            Return String.Empty
        End Try

    End Function

    ''' <summary>
    ''' Get Guid string with curly brackets 
    ''' </summary>
    ''' <param name="id">Guid</param>
    ''' <param name="returnLower">true: return lower case</param>
    ''' <returns>Guid string</returns>
    ''' <remarks></remarks>
    Public Shared Function FormatGuid(ByVal id As System.Guid, Optional ByVal returnLower As Boolean = False) As String
        Dim sId As String = String.Empty
        Try
            ' returnLower gives the unbraced lower-case form. Otherwise the result is braced
            ' upper case, the same form as NullId.
            If returnLower Then
                sId = id.ToString
            Else
                sId = "{" & UCase(id.ToString) & "}"
            End If

        Catch ex As Exception
            Return String.Empty
        End Try
        Return sId
    End Function

    ''' <summary>
    ''' Convert data type based on the specified parameters
    ''' </summary>
    ''' <param name="vObj">value to be converted</param>
    ''' <param name="dataType">[TypeCode]TypeCode of type to which convered </param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ConvertData(ByVal vObj As Object, ByVal dataType As TypeCode) As Object
        Dim value As Object = Nothing
        Try
            If Not vObj Is Nothing Then
                ' Only TypeCode.DateTime is converted. Every other TypeCode returns Nothing,
                ' as does a failed conversion.
                Select Case dataType
                    Case TypeCode.DateTime
                        value = CType(vObj, Date)
                End Select
            End If
        Catch ex As Exception
            value = Nothing
        End Try

        Return value
    End Function

    ''' <summary>
    ''' Check if the data type of parameter vObj is mini data type
    ''' </summary>
    ''' <param name="vObj">Data to check</param>
    ''' <param name="dataType">Data type of vObj</param>
    ''' <returns>true: vObj is of the mini data type; otherwise false</returns>
    ''' <remarks></remarks>
    Public Shared Function IsTypeMini(ByVal vObj As Object, _
                                      ByVal dataType As DbType) As Boolean
        Dim bOutput As Boolean = True

        ' An Identity counts as mini when its Id is empty or the braced null Guid. The
        ' unbraced form counts as not mini.
        If TypeOf vObj Is Albezo.CommonServices.DataTypes.Identity Then
            If CType(vObj, Albezo.CommonServices.DataTypes.Identity).Id = NullId OrElse _
                CType(vObj, Albezo.CommonServices.DataTypes.Identity).Id = String.Empty Then
                Return True
            Else
                Return False
            End If
        End If

        ' Nothing, DBNull and "" count as mini.
        If Not IsNothing(vObj) AndAlso _
           Not IsDBNull(vObj) AndAlso _
           CType(vObj, String) <> String.Empty Then

            Select Case dataType

                Case DbType.Boolean
                    ' True is not mini; False is.
                    bOutput = Not CType(vObj, Boolean)

                Case DbType.Date, DbType.DateTime
                    If IsDate(vObj) Then
                        If vObj > System.DateTime.MinValue Then
                            bOutput = False
                        End If
                    End If

                Case DbType.Byte
                    If IsNumeric(vObj) Then
                        If CType(vObj, Byte) > 0 Then
                            bOutput = False
                        End If
                    End If

                Case DbType.Double
                    If IsNumeric(vObj) Then
                        ' Only values above 0 are not mini, so a negative such as -3 counts as
                        ' mini. Non-numeric text also counts as mini.
                        If CType(vObj, Double) > 0 Then
                            bOutput = False
                        End If
                    End If

                Case DbType.Decimal
                    If IsNumeric(vObj) Then
                        If CType(vObj, Decimal) > 0 Then
                            bOutput = False
                        End If
                    End If

                Case DbType.Int16
                    If IsNumeric(vObj) Then
                        If CType(vObj, Integer) > 0 Then
                            bOutput = False
                        End If
                    End If

                Case DbType.Int32
                    If IsNumeric(vObj) Then
                        If CType(vObj, Integer) > 0 Then
                            bOutput = False
                        End If
                    End If

                Case Else
                    ' Any other type that has content is not mini.
                    bOutput = False

            End Select
        End If

        Return bOutput
    End Function

    ''' <summary>
    '''  Convert recordset into dataset 
    ''' </summary>
    ''' <param name="oRst">Recordset to convert</param>
    ''' <param name="sTableName">Optional: Name to use used for the output table (default: NewTable)</param>
    ''' <returns>Dataset object</returns>
    ''' <remarks></remarks>
    Public Shared Function Recordset2DataSet(ByVal oRst As Object, Optional ByVal sTableName As String = "NewTable") As DataSet
        Dim oAdapter As System.Data.OleDb.OleDbDataAdapter = New System.Data.OleDb.OleDbDataAdapter()
        Dim oDataSet As DataSet = New DataSet()

        Recordset2DataSet = Nothing
        Try
            If Not oRst Is Nothing Then
                ' An object that is not a Recordset throws InvalidCastException. It is caught,
                ' so the result is Nothing, as for any failure in Fill.
                oRst = CType(oRst, ADODB.Recordset)
                ' The OLE DB adapter fills only from a COM recordset (and OLE DB is not there under
                ' Mono): the stand-in recordset's fields and rows are copied instead.
                fillFromRecordset(oDataSet, oRst, sTableName)
                Recordset2DataSet = oDataSet
            End If
        Catch ex As Exception
            Recordset2DataSet = Nothing
        Finally
            oAdapter = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Adds table sTableName to oDataSet with a column per field (typed from the field's ADO type) and
    ''' a row per record from the current one to the end, as OleDbDataAdapter.Fill does with an ADO
    ''' recordset. The recordset is left open, at EOF.
    ''' </summary>
    Private Shared Sub fillFromRecordset(ByVal oDataSet As DataSet, ByVal oRst As ADODB.Recordset, ByVal sTableName As String)
        Dim oTable As DataTable = oDataSet.Tables.Add(sTableName)
        Dim oField As ADODB.Field
        For Each oField In oRst.Fields
            Select Case oField.Type
                Case ADODB.DataTypeEnum.adBoolean
                    oTable.Columns.Add(oField.Name, GetType(Boolean))
                Case ADODB.DataTypeEnum.adTinyInt, ADODB.DataTypeEnum.adUnsignedTinyInt
                    oTable.Columns.Add(oField.Name, GetType(Byte))
                Case ADODB.DataTypeEnum.adSmallInt
                    oTable.Columns.Add(oField.Name, GetType(Short))
                Case ADODB.DataTypeEnum.adInteger
                    oTable.Columns.Add(oField.Name, GetType(Integer))
                Case ADODB.DataTypeEnum.adBigInt
                    oTable.Columns.Add(oField.Name, GetType(Long))
                Case ADODB.DataTypeEnum.adSingle
                    oTable.Columns.Add(oField.Name, GetType(Single))
                Case ADODB.DataTypeEnum.adDouble
                    oTable.Columns.Add(oField.Name, GetType(Double))
                Case ADODB.DataTypeEnum.adCurrency, ADODB.DataTypeEnum.adDecimal, ADODB.DataTypeEnum.adNumeric
                    oTable.Columns.Add(oField.Name, GetType(Decimal))
                Case ADODB.DataTypeEnum.adDate, ADODB.DataTypeEnum.adDBDate, ADODB.DataTypeEnum.adDBTimeStamp
                    oTable.Columns.Add(oField.Name, GetType(Date))
                Case ADODB.DataTypeEnum.adGUID
                    oTable.Columns.Add(oField.Name, GetType(Guid))
                Case ADODB.DataTypeEnum.adBinary, ADODB.DataTypeEnum.adVarBinary, ADODB.DataTypeEnum.adLongVarBinary
                    oTable.Columns.Add(oField.Name, GetType(Byte()))
                Case Else
                    oTable.Columns.Add(oField.Name, GetType(String))
            End Select
        Next
        Dim oValues(oRst.Fields.Count - 1) As Object
        Dim i As Integer
        Do While Not oRst.EOF
            For i = 0 To oRst.Fields.Count - 1
                oValues(i) = oRst.Fields(i).Value
                ' The stand-in reads a uniqueidentifier as "{...}" text.
                If oTable.Columns(i).DataType Is GetType(Guid) AndAlso TypeOf oValues(i) Is String Then oValues(i) = New Guid(CStr(oValues(i)))
            Next
            oTable.Rows.Add(oValues)
            oRst.MoveNext()
        Loop
        oTable.AcceptChanges()
    End Sub

    ''' <summary>
    ''' Convert dataset into XML string 
    ''' </summary>
    ''' <param name="ds">Dataset to convert</param>
    ''' <returns>Inner XML string</returns>
    ''' <remarks></remarks>
    Public Shared Function DataSet2XML(ByVal ds As DataSet) As String
        Dim oReturn As String = String.Empty
        Try
            If Not ds Is Nothing AndAlso ds.Tables.Count > 0 Then
                oReturn = ds.GetXml.ToString
            End If
        Catch ex As Exception
            oReturn = String.Empty
        End Try
        Return oReturn
    End Function

    ''' <summary>
    ''' Convert DataSet to CPCode object 
    ''' </summary>
    ''' <param name="ds">DataSet to convert</param>
    ''' <param name="textColumn">Name of Text field</param>
    ''' <param name="valueColumn">Name of value field</param>
    ''' <returns>Instance of CPCode object</returns>
    ''' <remarks></remarks>
    Public Shared Function DataSet2Code(ByVal ds As DataSet, _
                                      ByVal textColumn As String, _
                                      ByVal valueColumn As String) As CPCode

        Dim oCode As New CPCode
        Try

            If Not ds Is Nothing AndAlso ds.Tables.Count > 0 Then

                oCode.ItemName = textColumn
                Dim n As Int16
                Dim c As CodeItem
                ' Only the first table is read. A missing column, or more than 32768 rows
                ' (beyond the Int16 counter), ends in the Catch and returns Nothing rather
                ' than a partial list.
                For n = 0 To ds.Tables(0).Rows.Count - 1
                    c = New CodeItem
                    c.Text = ds.Tables(0).Rows.Item(n).Item(textColumn).ToString
                    c.Value = ds.Tables(0).Rows.Item(n).Item(valueColumn).ToString
                    oCode.CodeItems.Add(c)
                Next

            End If
        Catch ex As Exception
            oCode = Nothing
        End Try

        Return oCode
    End Function

    ''' <summary>
    ''' Check if input value is numeric and less or equal to range 
    ''' </summary>
    ''' <param name="vData">value to validate</param>
    ''' <param name="dRange">range value</param>
    ''' <returns>true: is numeric and less or equal to range</returns>
    ''' <remarks></remarks>
    Public Shared Function ValidateNumeric(ByVal vData As Object, ByVal dRange As Decimal) As Boolean

        Dim bData As Boolean = False

        If IsNumeric(vData) Then
            ' The range is symmetric. With dRange 100, values from -100 to 100 pass and 100.5
            ' fails, while a negative dRange rejects every value.
            If CDec(vData) <= dRange And CDec(vData) >= dRange * -1 Then
                bData = True
            End If
        End If

        Return bData

    End Function

    ''' <summary>
    ''' Convert string to Guid
    ''' </summary>
    ''' <param name="sGUID">Guid string to covert</param>
    ''' <returns>Guid value</returns>
    ''' <remarks></remarks>
    Public Shared Function GetGUID(ByVal sGUID As String) As Guid

        Dim temp As String = String.Empty

        Try
            ' Single quotes are stripped first, so "'{...}'" is read as a braced Guid. A
            ' Nothing input is caught and gives Guid.Empty.
            temp = sGUID.Replace("'", String.Empty)

            ' 36 characters is the hyphenated form without braces, and 38 adds braces or
            ' parentheses. The 32-digit form returns Guid.Empty.
            If temp.Length = 36 OrElse temp.Length = 38 Then
                Return New Guid(temp)
            Else
                Return System.Guid.Empty
            End If

        Catch ex As Exception
            Return System.Guid.Empty
        End Try

    End Function

    ''' <summary>
    ''' Assign the value of the identity fields  to the xml nodes of the xmlDoc parameter. The xmldoc is represented 
    ''' by XmlNodeList with identity tags that are children of a common parent node.
    ''' </summary>
    ''' <param name="mIdentityNodes">represents an XmlNodeList containing 1 or more identity marked-up xml fragments.</param>
    ''' <param name="IdentityField">Reperesents the instance of the typed identity field whose values are assigned to the node list </param>
    ''' <remarks>This method effect is to update the xml node values of the mIdentityNodes parameter</remarks>
    Public Shared Sub AssignIdentityFieldValues(ByVal mIdentityNodes As XmlNodeList, _
                                                ByVal IdentityField As Identity, _
                                                Optional IncludeAlternateName As Boolean = False)

        ' An empty or Nothing list leaves the XML untouched.
        If mIdentityNodes Is Nothing OrElse mIdentityNodes.Count <= 0 Then Exit Sub

        For Each mIdentityNode As XmlNode In mIdentityNodes

            ' Node names are compared in lower case, so "Id" and "ID" also match. These are
            ' the element names that CreateElementsForIdentityField produces.
            Select Case mIdentityNode.Name.ToString.ToLower

                Case "id"
                    If IdentityField.GetType Is GetType(Guid) Then
                        Dim isId As Boolean = COMUtility.IsValidId(IdentityField.Id)
                        If isId Then mIdentityNode.InnerText = IdentityField.Id
                    Else
                        mIdentityNode.InnerText = IdentityField.Id
                    End If

                Case "name"
                    If IdentityField.Name = String.Empty Then
                        'dont overwrite the existing name with an empty name.
                    Else
                        mIdentityNode.InnerText = IdentityField.Name
                    End If
                Case "alternatename"
                    ' The alternate name is written only when it is requested and not empty.
                    If IncludeAlternateName AndAlso IdentityField.AlternateName <> String.Empty Then
                        mIdentityNode.InnerText = IdentityField.AlternateName
                    End If
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Serialize an object to an XML fragment
    ''' </summary>
    ''' <param name="oObj">Object to serialize</param>
    ''' <returns>Return XML output representation of the object</returns>
    ''' <remarks></remarks>
    Friend Shared Function SerializeToXML(ByVal oObj As Object) As String
        Dim sw As New System.IO.StringWriter
        SerializeToXML = String.Empty
        Try
            If Not IsNothing(oObj) Then
                ' XmlSerializer needs a public type with a parameterless constructor. Any
                ' failure returns "".
                Dim xs As New XmlSerializer(oObj.GetType)
                xs.Serialize(sw, oObj)
                ' Output from a StringWriter declares utf-16 encoding.
                SerializeToXML = sw.ToString
            End If
        Catch ex As Exception
            SerializeToXML = String.Empty
        Finally
            sw = Nothing
        End Try
    End Function

    ''' <summary>
    ''' XML function to update the value of the child node
    ''' </summary>
    ''' <param name="xmlDoc">Reference xml document to update</param>
    ''' <param name="parentName">Parent node name</param>
    ''' <param name="nodeName">Name of node to udpate its value</param>
    ''' <param name="nodeValue">New value of the node</param>
    ''' <param name="iMode">0: No XML node add
    ''' 1: Add the XML node
    ''' </param>
    ''' <remarks></remarks>
    Public Shared Sub XMLSetChildValue(ByRef xmlDoc As XmlDocument, _
                                       ByVal parentName As String, _
                                       ByVal nodeName As String, _
                                       ByVal nodeValue As String, _
                                       Optional ByVal iMode As Byte = 0)

        Dim allChildNodes As Xml.XmlNodeList = Nothing

        If xmlDoc Is Nothing Then Exit Sub
        If Not Len(nodeName) > 0 Then Exit Sub
        If Not Len(parentName) > 0 Then Exit Sub

        ' The search covers the whole document, so the first nodeName anywhere is updated
        ' whether or not it sits under parentName. The names go into XPath unescaped, so they
        ' must be plain element names.
        allChildNodes = xmlDoc.SelectNodes("//" & nodeName)
        If allChildNodes Is Nothing Then Exit Sub
        If allChildNodes.Count > 0 Then
            allChildNodes(0).InnerText = nodeValue
        Else
            If iMode = 1 Then
                ' The new child goes under the first parentName found. If there is no such
                ' parent, nothing is added.
                allChildNodes = xmlDoc.SelectNodes("//" & parentName)
                If Not allChildNodes Is Nothing AndAlso allChildNodes.Count > 0 Then
                    Dim l_Node As XmlElement
                    l_Node = xmlDoc.CreateElement(nodeName)
                    l_Node.InnerText = nodeValue
                    allChildNodes(0).AppendChild(l_Node)
                End If
            End If
        End If

        allChildNodes = Nothing
    End Sub

    ''' <summary>
    ''' XML function to update the value of the child node
    ''' </summary>
    ''' <param name="xmlDoc">Reference xml document to update</param>
    ''' <param name="xmlNode">Reference node to update</param>
    ''' <param name="parentName">Parent node name</param>
    ''' <param name="nodeName">Name of node to udpate its value</param>
    ''' <param name="nodeValue">New value of the node</param>
    ''' <param name="iMode">0: No XML node add
    ''' 1: Add the XML node
    ''' </param>
    ''' <remarks></remarks>
    Public Shared Sub XMLSetChildValueNode(ByRef xmlDoc As XmlDocument, _
                                           ByRef xmlNode As XmlElement, _
                                       ByVal parentName As String, _
                                       ByVal nodeName As String, _
                                       ByVal nodeValue As String, _
                                       Optional ByVal iMode As Byte = 0)

        Dim subNode As XmlNode = Nothing

        If xmlNode Is Nothing Then Exit Sub
        If Not Len(nodeName) > 0 Then Exit Sub
        If Not Len(parentName) > 0 Then Exit Sub

        subNode = xmlNode.SelectSingleNode(nodeName)
        If Not subNode Is Nothing Then
            subNode.InnerText = nodeValue
        Else
            If iMode = 1 Then
                Dim l_Node As XmlElement
                ' xmlDoc must be the owner document of xmlNode, otherwise AppendChild throws
                ' ArgumentException.
                l_Node = xmlDoc.CreateElement(nodeName)
                l_Node.InnerText = nodeValue
                xmlNode.AppendChild(l_Node)
            End If
        End If

        subNode = Nothing
    End Sub

    ''' <summary>
    ''' Normalize xml node value
    ''' </summary>
    ''' <param name="sXMLString">XML string value to normalize</param>
    ''' <returns>Normalized XMl string</returns>
    ''' <remarks></remarks>
    Public Shared Function CleanXMLString(ByVal sXMLString As String) As String
        ' A Nothing input throws here, before the Try, and the exception reaches the caller.
        Dim sbOutput As New System.Text.StringBuilder(sXMLString.Length)
        Dim readerSettings As XmlReaderSettings = Nothing

        Try
            readerSettings = New XmlReaderSettings
            readerSettings.CheckCharacters = True
            readerSettings.CloseInput = True
            readerSettings.ValidationType = ValidationType.None

            ' Pipes are replaced with spaces before parsing because "|" is the character
            ' IsValidateString rejects. The replacement keeps the string length.
            Using reader As XmlReader = XmlReader.Create(New StringReader(COMUtility.RemovePipe(sXMLString)), readerSettings)
                ' Only elements, attributes, text and end tags are written back. The XML
                ' declaration, comments, CDATA, processing instructions and whitespace-only
                ' nodes are dropped.
                reader.Read()
                While Not reader.EOF AndAlso reader.ReadState = ReadState.Interactive
                    Select Case reader.NodeType
                        Case XmlNodeType.Element
                            ' Output the element
                            sbOutput.AppendFormat("<{0}", reader.Name)
                            If (reader.HasAttributes) Then
                                While reader.MoveToNextAttribute
                                    ' Output the attribute name and value
                                    sbOutput.AppendFormat(" {0}={2}{1}{2}", _
                                      reader.Name, _
                                      System.Web.Security.AntiXss.AntiXssEncoder.XmlAttributeEncode(reader.Value), _
                                      reader.QuoteChar)
                                End While
                                ' Moving back to the element makes IsEmptyElement below test
                                ' the element rather than its last attribute.
                                reader.MoveToElement()
                            End If
                            ' A self-closing element produces no EndElement node, so its "/>"
                            ' has to be written here.
                            If reader.IsEmptyElement Then
                                sbOutput.Append(" /")
                            End If
                            sbOutput.Append(">")
                        Case XmlNodeType.Text
                            ' Output the text
                            sbOutput.Append(System.Web.Security.AntiXss.AntiXssEncoder.XmlEncode(reader.Value))
                        Case XmlNodeType.EndElement
                            ' Output the end of the element
                            sbOutput.AppendFormat("</{0}>", reader.Name)
                    End Select
                    reader.Read()
                End While
            End Using
        Catch ex As Exception
            ' Any read error discards the partial output. The caller gets "" rather than
            ' truncated XML.
            sbOutput.Length = 0
        End Try
        Return sbOutput.ToString()
    End Function

    ''' <summary>
    ''' Transform UDF XML node values of sNewUDFXml into existing sOrgUDFXML and add missing child nodes 
    ''' </summary>
    ''' <param name="sNewUDFXml">New Xml string value of UDF</param>
    ''' <param name="sOrgUDFXml">Original UDF Xml string representation of database entity</param>
    ''' <returns>new updated UDF Xml representation</returns>
    ''' <remarks></remarks>
    Public Shared Function TransformUDFXml(ByVal sNewUDFXml As String, ByVal sOrgUDFXml As String, ByVal oCPEx As ApiException) As String

        ' The new XML's root must have a "fields" child directly. The original must have a
        ' "udf" element under its root, which in turn holds "fields". If either shape is
        ' missing, the merge ends in the Catch and returns "".
        Dim sNewUDFNodeValue As String = String.Empty
        Dim sNewUDFNodeName As String = String.Empty
        Dim sStrReturn As String = String.Empty
        Dim elFound As System.Xml.Linq.XElement
        Dim elNewXml As System.Xml.Linq.XElement
        Dim elOrgXml As System.Xml.Linq.XElement

        ' Errors and warnings are gathered on a clone. They are copied back to oCPEx in
        ' Finally.
        Dim oLocalCPEx As ApiException = oCPEx.Clone
        Dim sf As New System.Diagnostics.StackFrame
        Try
            oLocalCPEx.SetSource(sf)
            sf = Nothing
            ' CleanXMLString returns "" for unreadable XML, and parsing "" throws. So bad
            ' input on either side ends in the Catch with an empty result.
            elNewXml = XElement.Parse(CleanXMLString(sNewUDFXml))
            elOrgXml = XElement.Parse(CleanXMLString(sOrgUDFXml))

            If elNewXml Is Nothing Then
                If elOrgXml Is Nothing Then
                    Return String.Empty
                Else
                    Return elOrgXml.ToString
                End If
            End If

            If elNewXml.HasElements Then

                Dim newUDF = From newItem In elNewXml.Element("fields").Elements

                For Each child In newUDF
                    ' Whether the fieldname attribute contains "code" decides which child
                    ' element is read. Code fields supply only a name; text fields supply a
                    ' name and a value.
                    If child.Attribute("fieldname").Value.ToLower.IndexOf("code") <> -1 Then
                        sNewUDFNodeName = child.Element("cpcode").Attribute("name").Value.ToString
                    Else
                        sNewUDFNodeName = child.Element("cptext").Attribute("name").Value.ToString
                        sNewUDFNodeValue = child.Element("cptext").Attribute("value").Value.ToString
                    End If

                    ' The name is rewritten with one leading capital and the rest in lower
                    ' case, so "COLORCODE" becomes "Colorcode". The XPath lookups below match
                    ' "name" attributes in exactly this form. An empty name throws here.
                    sNewUDFNodeName = sNewUDFNodeName.Substring(0, 1).ToUpper & sNewUDFNodeName.Substring(1).ToLower

                    ' The merge path is chosen by the rewritten name, so a code field takes
                    ' the code path only if its name also contains "code".
                    If sNewUDFNodeName.ToLower.IndexOf("code") <> -1 Then
                        'automatically add any new CODE value(s) into the current UDF

                        elFound = elOrgXml.XPathSelectElement("//udf/fields/fielditem/cpcode[@name='" & sNewUDFNodeName & "']")
                        If Not elFound Is Nothing Then
                            If child.Element("cpcode").HasElements Then
                                Dim newCodeItems = From newCodeItem In child.Element("cpcode").Elements("codeitem")
                                For Each idItem As XElement In newCodeItems
                                    ' An existing item matches an incoming one either by
                                    ' value, after both values go through ValidatedId and are
                                    ' compared ignoring case, or by trimmed text compared
                                    ' ignoring case.
                                    Dim existingId = elFound.Elements().FirstOrDefault(Function(item) _
                                        (Not item.Attribute("value") Is Nothing AndAlso item.Attribute("value").Value.Trim.Length > 0 AndAlso _
                                         ValidatedId(item.Attribute("value").Value.Trim, False).Equals(ValidatedId(idItem.Attribute("value").Value.Trim, False), StringComparison.InvariantCultureIgnoreCase)) OrElse _
                                        (Not item.Attribute("text") Is Nothing AndAlso item.Attribute("text").Value.Trim.Length > 0 AndAlso _
                                         item.Attribute("text").Value.Trim.Equals(idItem.Attribute("text").Value.Trim, StringComparison.InvariantCultureIgnoreCase)))
                                    If Not existingId Is Nothing Then
                                        ' Only a blank value or text on the matched item is
                                        ' filled from the incoming item. A non-empty value or
                                        ' text already there is kept.
                                        If existingId.Attribute("value") Is Nothing OrElse existingId.Attribute("value").Value.Trim = String.Empty Then
                                            existingId.SetAttributeValue("value", idItem.Attribute("value").Value.Trim)
                                        End If
                                        If existingId.Attribute("text") Is Nothing OrElse existingId.Attribute("text").Value.Trim = String.Empty Then
                                            existingId.SetAttributeValue("text", idItem.Attribute("text").Value.Trim)
                                        End If
                                        ' upd_count counts how many times this call has
                                        ' matched the same existing item. It starts at 1 and
                                        ' is removed from every codeitem before the result is
                                        ' returned.
                                        If existingId.Attribute("upd_count") Is Nothing OrElse existingId.Attribute("upd_count").Value.Trim = String.Empty Then
                                            existingId.SetAttributeValue("upd_count", 1)
                                        Else
                                            existingId.SetAttributeValue("upd_count", Convert.ToInt16(existingId.Attribute("upd_count").Value) + 1)
                                        End If
                                        ' Two incoming items hitting one existing item mean
                                        ' its name or id is duplicated. The item is then
                                        ' deselected and warning -11 is raised, rather than
                                        ' taking either selection.
                                        If Convert.ToInt16(existingId.Attribute("upd_count").Value) > 1 Then
                                            existingId.SetAttributeValue("selected", "0")
                                            oLocalCPEx.SetWarnings(-11, "Can't get internal id for [" & sNewUDFNodeName & "] because duplicate name/userdefinedid exists in Albezo")
                                        Else
                                            existingId.SetAttributeValue("selected", idItem.Attribute("selected").Value.Trim)
                                        End If
                                    Else
                                        ' An incoming item with no match is added only when
                                        ' its "selected" is "1". Unselected new items are
                                        ' dropped.
                                        If idItem.Attribute("selected").Value = "1" Then
                                            ' A missing "multiselect" attribute reads as
                                            ' Nothing, which is not equal to "0", so the field
                                            ' is then treated as multi-select.
                                            Dim bIsMultiSelect As Boolean = CStr(elFound.Attribute("multiselect")) <> "0"
                                            Dim iSelCount As Integer = 0
                                            If bIsMultiSelect = False Then
                                                ' Every existing codeitem needs a "selected"
                                                ' attribute at this point. Otherwise this lookup
                                                ' throws and the whole merge returns "".
                                                Dim sel = elFound.Elements().FirstOrDefault(Function(item) item.Attribute("selected").Value = "1")
                                                If Not sel Is Nothing Then
                                                    If Not sel.Attribute("upd_count") Is Nothing AndAlso Not String.IsNullOrEmpty(sel.Attribute("upd_count").Value) Then
                                                        iSelCount = Convert.ToInt16(sel.Attribute("upd_count").Value)
                                                    End If
                                                End If
                                                ' A selected item that carries upd_count was matched
                                                ' or added earlier in this call. A second selected
                                                ' value for a single-select field therefore clears
                                                ' that one and raises -11, and the new item is not
                                                ' added.
                                                If iSelCount > 0 Then
                                                    sel.SetAttributeValue("selected", "0")
                                                    oLocalCPEx.SetWarnings(-11, "Can't update single select [" & sNewUDFNodeName & "] with multiple values")
                                                Else
                                                    ' When the current selection comes from the stored
                                                    ' XML, all stored items are removed, so the incoming
                                                    ' item becomes the only entry.
                                                    elFound.Elements.Remove()
                                                End If
                                            End If
                                            ' For a multi-select field iSelCount stays 0, so a
                                            ' selected new item is always appended.
                                            If iSelCount = 0 Then
                                                'make new xml for codeitem, upd_count it, and add it to existing xml
                                                idItem.SetAttributeValue("upd_count", 1)
                                                elFound.Add(idItem)
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        Else
                            ' A code field that is absent from the original is added whole,
                            ' including all of its items.
                            elOrgXml.Element("udf").Element("fields").Add(child)
                        End If
                    Else
                        elFound = elOrgXml.XPathSelectElement("//udf/fields/fielditem/cptext[@name='" & sNewUDFNodeName & "']")
                        If Not elFound Is Nothing Then
                            ' A text field takes the incoming value unconditionally, even an
                            ' empty one.
                            elFound.SetAttributeValue("value", sNewUDFNodeValue)
                        Else
                            'automatically add any new TEXT value(s) into the current UDF
                            elOrgXml.Element("udf").Element("fields").Add(child)
                        End If
                    End If
                Next
            End If

            'clear the upd_count attribute for all codeitems
            Dim allCodeItems = (From field As XElement In elOrgXml.Element("udf").Element("fields").Elements("fielditem") Where Not field.Element("cpcode") Is Nothing Select field).SelectMany(Function(item) item.Element("cpcode").Elements("codeitem"))
            For Each item As XElement In allCodeItems
                If Not item.Attribute("upd_count") Is Nothing Then
                    item.Attribute("upd_count").Remove()
                End If
            Next
            sStrReturn = elOrgXml.ToString
        Catch ex As Exception
            oLocalCPEx.CopyError(ex)
            sStrReturn = String.Empty
        Finally
            ' This runs on success and on failure alike. The caller's exception object
            ' receives the clone's errors and warnings, and its logs are written.
            oCPEx.CopyError(oLocalCPEx)
            oCPEx.WriteLogs()
            oLocalCPEx.Dispose()

        End Try

        Return sStrReturn

    End Function

    ''' <summary>
    ''' Appends &lt;action&gt;create&lt;/action&gt; as the last child of the root. Empty input
    ''' gives "", and errors are handled through a clone as in TransformUDFXml.
    ''' </summary>
    Public Shared Function AddActionForUDF(ByVal sUDFXml As String, ByVal oCPEx As ApiException) As String

        Dim oLocalCPEx As ApiException = oCPEx.Clone
        Dim sf As New System.Diagnostics.StackFrame
        Dim createUDF As XElement = Nothing
        Dim newUDFAction As XElement
        Dim sOutput As String = String.Empty
        Try
            oLocalCPEx.SetSource(sf)
            sf = Nothing
            oLocalCPEx.SetLogs(CPLogLevelType.Detailed, sUDFXml, "sUDFXml:")
            ' In VB, Nothing compares equal to "", so a Nothing input is skipped as well.
            If (sUDFXml <> "") Then
                createUDF = XElement.Parse(CleanXMLString(sUDFXml))
            End If
            If Not createUDF Is Nothing Then
                newUDFAction = New XElement("action")
                newUDFAction.Value = "create"
                createUDF.Add(newUDFAction)
                sOutput = createUDF.ToString
            End If
        Catch ex As Exception
            oLocalCPEx.CopyError(ex)
            sOutput = String.Empty
        Finally
            oCPEx.CopyError(oLocalCPEx)
            oCPEx.WriteLogs()
            oLocalCPEx.Dispose()
        End Try

        Return sOutput

    End Function

    ''' <summary>
    ''' Remove Pipe delimeter
    ''' </summary>
    ''' <param name="sStr">A string to be filtered Pipe</param>
    ''' <returns>Filtered string</returns>
    ''' <remarks></remarks>
    Public Shared Function RemovePipe(ByVal sStr As String) As String

        ' A Nothing input throws NullReferenceException here.
        If sStr.Length > 0 Then
            sStr = sStr.Replace("|", " ")
        End If

        RemovePipe = sStr

    End Function


    ''' <summary>
    ''' Create an XML element with the required basic attributes for inewxml fields
    ''' </summary>
    ''' <param name="sField"></param>
    ''' <param name="sId"></param>
    ''' <param name="iNew"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CreateElement(ByVal sField As String, ByVal sId As String, ByVal iNew As String) As XElement

        Dim elOutput As XElement = Nothing

        Try
            elOutput = New XElement("r")
            ' SetAttributeValue with Nothing omits the attribute, so a Nothing sField, sId or
            ' iNew gives an element without it. "name" is always present and empty.
            elOutput.SetAttributeValue("tagname", sField)
            elOutput.SetAttributeValue("id", sId)
            elOutput.SetAttributeValue("name", "")
            elOutput.SetAttributeValue("inew", iNew)

        Catch ex As Exception
            elOutput = Nothing
        End Try

        Return elOutput

    End Function

    ''' <summary>
    ''' Creates an Xml element which represents the xml representation of an Indentity field. 
    ''' Identity xml fragments are marked up as follows:
    ''' </summary>
    ''' <param name="sField">The parent name of the fragment</param>
    ''' <param name="sId">The id value of the identity field</param>
    ''' <param name="sName">The name value of the identity field</param>
    ''' <param name="sAltName">The Alternate Name value of the identity field</param>
    ''' <returns>An XElement worth of xml the represents the identity field</returns>
    ''' <remarks></remarks>
    Public Shared Function CreateElementsForIdentityField(ByVal sField As String, ByVal sId As String, ByVal sName As String, Optional ByVal sAltName As String = "") As XElement

        Dim elOutput As XElement = Nothing
        Dim elDetail As XElement = Nothing

        Try
            ' Builds <sField><id/><name/><alternatename/></sField>. An invalid element name,
            ' or Nothing for any of the three values (the Value setter rejects null), returns
            ' Nothing.
            elOutput = New XElement(sField)
            elDetail = New XElement("id")
            elDetail.Value = sId
            elOutput.Add(elDetail)
            elDetail = Nothing
            elDetail = New XElement("name")
            elDetail.Value = sName
            elOutput.Add(elDetail)
            elDetail = Nothing
            elDetail = New XElement("alternatename")
            elDetail.Value = sAltName
            elOutput.Add(elDetail)
            elDetail = Nothing

        Catch ex As Exception
            elOutput = Nothing
        End Try

        Return elOutput

    End Function

    ''' <summary>
    ''' GetApiError
    ''' </summary>
    ''' <param name="sBrokenRuleName"></param>
    ''' <param name="sErrorDescription"></param>
    ''' <param name="sApiErrorField"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetApiErrorCode(ByVal sBrokenRuleName As String, ByVal sErrorDescription As String, _
       ByRef sApiErrorField As String) As Int16

        Dim iStart As Integer
        Dim iStart2 As Integer
        Dim iEnds As Integer
        Dim iIndex As Integer
        Dim sProfileErrorString As String = String.Empty
        Dim sProfileErrorData As String = String.Empty
        Dim saProfileDataErrors As String() = Nothing
        Dim saProfileDataField As String() = Nothing
        Dim iProfileDataError As Int16 = -1
        Dim isValidBR As Boolean

        Dim sErrorMessage As String = String.Empty
        Dim sBRNameData As String = String.Empty
        Dim sBRNameField As String = String.Empty

        Try
            ' A broken-rule name that parses as an absolute URI supplies both code and field
            ' from its query string. Only UriFormatException is caught, so a Nothing name
            ' throws to the caller.
            Dim uriTest As New Uri(sBrokenRuleName)

            sProfileErrorData = uriTest.GetSafeValueFromQueryString(Of String)("ApiErrorCode")
            sProfileErrorString = uriTest.GetSafeValueFromQueryString(Of String)("ApiErrorField")

            isValidBR = True

        Catch ex As UriFormatException
            isValidBR = False
            'just try to parse the apierrorcode and apierrorfield for obsolete subscribers.

        End Try

        If Not isValidBR Then

            ' This fallback runs for a name that does not parse as a URI, and it only scans
            ' for the error code, never the field.
            iStart = sBrokenRuleName.IndexOf("ApiErrorCode=")
            If iStart >= 0 Then
                ' 13 is the length of "ApiErrorCode=", so iStart moves to the first character
                ' of the code. The code then runs to the next "&", or to the end of the string
                ' if there is none.
                iStart = iStart + 13
                iEnds = sBrokenRuleName.IndexOf("&", iStart)
                If iEnds > 0 Then
                    sProfileErrorData = sBrokenRuleName.Substring(iStart, iEnds - iStart)
                Else
                    sProfileErrorData = sBrokenRuleName.Substring(iStart, Len(sBrokenRuleName) - iStart)
                End If
            End If
        End If

        ' If no field came from the URI, the description is searched for a
        ' "{ApiErrorCode=...;ApiErrorField=...}" block. If the description has no
        ' "ApiErrorCode=" after index 0, the whole description becomes the field.
        If String.IsNullOrEmpty(sProfileErrorString) Then
            iStart = sErrorDescription.IndexOf("ApiErrorCode=")
            If iStart > 0 Then
                iStart2 = sErrorDescription.IndexOf("{")
                iEnds = sErrorDescription.IndexOf("}")

                If iStart2 >= 0 And iEnds > 0 Then
                    ' The slice starts at the first "{" and ends just before the first "}", so
                    ' the opening brace stays in and the closing one is dropped. Both braces
                    ' must be found.
                    sProfileErrorString = sErrorDescription.Substring(iStart2, iEnds - iStart2)
                    saProfileDataErrors = sProfileErrorString.Split(New [String]() {";"}, System.StringSplitOptions.RemoveEmptyEntries)
                    sProfileErrorData = saProfileDataErrors(0).ToString
                    ' Each segment starts with a 14-character prefix. The first is
                    ' "{ApiErrorCode=", because the Substring above keeps the opening brace,
                    ' and the second is "ApiErrorField=". For example,
                    ' "{ApiErrorCode=5;ApiErrorField=Phone}" gives code "5" and field "Phone".
                    ' A block with only one segment, or with segments shorter than the prefix,
                    ' throws here, and this part has no handler.
                    sProfileErrorData = sProfileErrorData.Substring(14, Len(sProfileErrorData) - 14)
                    sApiErrorField = saProfileDataErrors(1).ToString
                    sApiErrorField = sApiErrorField.Substring(14, Len(sApiErrorField) - 14)
                End If
            Else
                sApiErrorField = sErrorDescription

            End If
        Else
            sApiErrorField = sProfileErrorString
        End If

        If saProfileDataErrors Is Nothing AndAlso Not String.IsNullOrEmpty(sProfileErrorString) Then
            saProfileDataErrors = sProfileErrorString.Split(New [String]() {";"}, System.StringSplitOptions.RemoveEmptyEntries)
        End If

        ' Codes separated by ";" are paired by position with the segments in
        ' saProfileDataErrors, which builds a message of the form "code: field; code: field".
        If Not sProfileErrorData Is Nothing AndAlso Not sProfileErrorData.Length = 0 Then
            saProfileDataField = sProfileErrorData.Split(New [String]() {";"}, System.StringSplitOptions.RemoveEmptyEntries)
            For iIndex = 0 To saProfileDataField.Length - 1
                sBRNameData = saProfileDataField(iIndex)
                If Not saProfileDataErrors Is Nothing AndAlso iIndex < saProfileDataErrors.Length Then
                    sBRNameField = saProfileDataErrors(iIndex)
                End If
                If sBRNameData <> String.Empty Or sBRNameField <> String.Empty Then
                    If sErrorMessage = String.Empty Then
                        sErrorMessage = String.Concat(sBRNameData, ": ", sBRNameField)
                    Else
                        sErrorMessage = String.Concat(sErrorMessage, "; ", sBRNameData, ": ", sBRNameField)
                    End If

                End If

            Next

        End If
        ' -17 is returned whenever a message was built, and the message is then appended after
        ' the description in sApiErrorField. Otherwise the result is -1 and sApiErrorField
        ' keeps the field text set above.
        If sErrorMessage <> String.Empty Then
            sApiErrorField = String.Concat(sErrorDescription, " ", sErrorMessage)
            iProfileDataError = -17

        End If
        Return iProfileDataError

    End Function
    ''' <summary>
    ''' Convert input to boolean type
    ''' </summary>
    ''' <param name="vInput">Value to convert</param>
    ''' <returns>return boolean value of the input value</returns>
    ''' <remarks></remarks>
    Public Shared Function CBool2SQL(ByVal vInput As Object) As Boolean
        Dim bOutput As Boolean = False
        If IsDBNull(vInput) Then Return bOutput

        ' Trim turns Nothing into "", which gives False.
        vInput = Trim(vInput)

        If vInput <> "" Then
            ' "1" and "True" give True. Text that CBool cannot read, such as "yes", throws
            ' InvalidCastException to the caller.
            bOutput = CBool(vInput)
        End If

        Return bOutput

    End Function

    ''' <summary>
    ''' Convert input to DBNull type
    ''' </summary>
    ''' <param name="vInput">Value to convert</param>
    ''' <param name="iNullType">Return value type = 
    ''' 0 - DBNull
    ''' 1 - 0
    ''' 2 - nothing</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CDate2SQL(ByVal vInput As Object, Optional ByVal iNullType As Byte = 0) As Object

        Dim oReturn As Object

        ' Only 2 yields Nothing; 0, 1 and any other value yield DBNull.
        Select Case iNullType
            Case 0 'return DBNull value
                oReturn = System.DBNull.Value
            Case 2 'return nothing
                oReturn = Nothing
            Case Else
                oReturn = System.DBNull.Value

        End Select

        If IsDBNull(vInput) Then Return oReturn

        vInput = Trim(vInput)

        ' Text that is not a date also returns the default chosen above.
        If IsDate(vInput) Then
            oReturn = CDate(vInput)
        End If

        Return oReturn

    End Function

    ''' <summary>
    ''' Convert input to integer type
    ''' </summary>
    ''' <param name="vInput">Value to convert</param>
    ''' <param name="iNullType">Return value type = 
    ''' 0 - DBNull
    ''' 1 - 0
    ''' 2 - nothing</param>
    ''' <returns>Return integer type of the input value</returns>
    ''' <remarks></remarks>
    Public Shared Function CInt2SQL(ByVal vInput As Object, Optional ByVal iNullType As Byte = 0) As Object

        Dim oReturn As Object

        Select Case iNullType
            Case 0 'return DBNull value
                oReturn = System.DBNull.Value
            Case 1 'return 0
                oReturn = 0
            Case 2 'return nothing
                oReturn = Nothing
            Case Else
                oReturn = System.DBNull.Value

        End Select

        If IsDBNull(vInput) Then Return oReturn

        vInput = Trim(vInput)

        If IsNumeric(vInput) Then
            ' CShort rounds halves to even and accepts only -32768 to 32767. "2.5" gives 2,
            ' "3.5" gives 4, and "40000" throws OverflowException, which is not caught.
            oReturn = CShort(vInput)
        End If

        Return oReturn

    End Function

    ''' <summary>
    ''' Convert input to double type
    ''' </summary>
    ''' <param name="vInput">Value to convert</param>
    ''' <param name="iNullType">Return value type = 
    ''' 0 - DBNull
    ''' 1 - 0
    ''' 2 - nothing</param>
    ''' <returns>Return double type of the input value</returns>
    ''' <remarks></remarks>
    Public Shared Function CDbl2SQL(ByVal vInput As Object, Optional ByVal iNullType As Byte = 0) As Object

        Dim oReturn As Object

        Select Case iNullType
            Case 0 'return DBNull value
                oReturn = System.DBNull.Value
            Case 1 'return 0
                oReturn = 0.0
            Case 2 'return nothing
                oReturn = Nothing
            Case Else
                oReturn = System.DBNull.Value

        End Select

        If IsDBNull(vInput) Then Return oReturn

        vInput = Trim(vInput)

        If IsNumeric(vInput) Then
            oReturn = CDbl(vInput)
        End If

        Return oReturn

    End Function

    ''' <summary>
    ''' Convert input to decimal type
    ''' </summary>
    ''' <param name="vInput">Value to convert</param>
    ''' <param name="iNullType">Return value type = 
    ''' 0 - DBNull
    ''' 1 - 0
    ''' 2 - nothing</param>
    ''' <returns>Return decimal type of the input value</returns>
    ''' <remarks></remarks>
    Public Shared Function CDec2SQL(ByVal vInput As Object, Optional ByVal iNullType As Byte = 0) As Object

        Dim oReturn As Object

        Select Case iNullType
            Case 0 'return DBNull value
                oReturn = System.DBNull.Value
            Case 1 'return 0
                oReturn = 0D
            Case 2 'return nothing
                oReturn = Nothing
            Case Else
                oReturn = System.DBNull.Value

        End Select

        If IsDBNull(vInput) Then Return oReturn

        vInput = Trim(vInput)

        If IsNumeric(vInput) Then
            oReturn = CDec(vInput)
        End If

        Return oReturn

    End Function

    ''' <summary>
    ''' Compare two values are equal if they are both numbers
    ''' </summary>
    ''' <param name="vD1">First value to compare</param>
    ''' <param name="vD2">Second value to compaire</param>
    ''' <returns>true: if the two values are numbers and equal, otherwise false</returns>
    ''' <remarks></remarks>
    Public Shared Function NumberEqual(ByVal vD1 As Object, ByVal vD2 As Object) As Boolean
        ' Any conversion error, such as non-numeric text, jumps to errH and returns False.
        On Error GoTo errH

        NumberEqual = False

        If IsReference(vD1) Then
            If vD1 Is Nothing Then
                Exit Function
            End If
        End If

        If IsReference(vD2) Then
            If vD2 Is Nothing Then
                Exit Function
            End If
        End If

        ' DBNull and "" count as zero, so "" equals 0 and "0.00", and "" equals "". Nothing on
        ' either side returns False.
        If IsDBNull(vD1) Then vD1 = ""
        If IsDBNull(vD2) Then vD2 = ""

        If Len(vD1) = 0 Then
            If Len(vD2) = 0 Then
                NumberEqual = True
            ElseIf vD2 = 0 Or CDec(vD2) = 0 Then
                NumberEqual = True
            End If
            Exit Function
        End If

        If Len(vD2) = 0 Then
            If vD1 = 0 Or CDec(vD1) = 0 Then
                NumberEqual = True
            End If

            Exit Function
        End If

        ' The values are compared as Decimal, so "1.0" equals 1.
        If CDec(vD1) = CDec(vD2) Then
            NumberEqual = True
        End If

errH:

    End Function

    ''' <summary>
    ''' Compare two Guid strings for equality
    ''' </summary>
    ''' <param name="Id1">First Guid string to compare</param>
    ''' <param name="Id2">Second Guid string to compare</param>
    ''' <returns>true: both Guids are the same</returns>
    ''' <remarks></remarks>
    Public Shared Function CompareGuid(ByVal Id1 As String, ByVal Id2 As String) As Boolean
        Dim bCompare As Boolean = False

        ' Both values are normalized to braced upper case, so braces and letter case do not
        ' matter and the null Guid is allowed. Two unparsable values compare False because Id1
        ' is then empty.
        Id1 = ValidatedId(Id1, True, False)
        Id2 = ValidatedId(Id2, True, False)
        If Len(Id1) > 0 Then
            If Id1 = Id2 Then
                bCompare = True
            End If
        End If

        Return bCompare
    End Function

    ''' <summary>
    ''' Function to validate string value for using in UI/Profile object and sub object
    ''' Following are the validation:
    ''' 1. String cannot be greater than the defined length
    ''' 2. String cannot contain the special characters listed below since they are used to 
    '''    serializing fixed length strings into one field in the database:
    '''      | (vertical bar)
    ''' </summary>
    ''' <param name="sStr">String to validate</param>
    ''' <returns>true: if input string is valid</returns>
    ''' <remarks></remarks>
    Public Shared Function IsValidateString(ByVal sStr As String) As Boolean
        ' Every character in sSa is forbidden; add characters here to extend the set. Nothing
        ' and "" are valid.
        Dim sSa As String = "|"
        Dim sTmp As String
        Dim i As Int16

        If Len(sStr) = 0 Then
            Return True
        End If

        For i = 1 To Len(sSa)
            sTmp = Mid$(sSa, i, 1)
            If InStr(sStr, sTmp) > 0 Then
                Return False
            End If
        Next i
        Return True
    End Function

    ''' <summary>
    ''' Only the Guid case of Empty2DataTypeMini uses this enum. ReturnNothing and unlisted
    ''' values give Nothing.
    ''' </summary>
    Public Enum CPEmptyGuidType
        'Return Empty String
        ReturnEmptyString = 0
        'Return NullGuid String
        ReturnNullIdString = 1
        'Return NullGuid Guid
        ReturnNullIdGuid = 2
        'Return DBNull
        ReturnDBNull = 3
        'Return Nothing
        ReturnNothing = 4
    End Enum

    ''' <summary>
    ''' Enumeration constants for the return type of the empty/nothing function 
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum CPRetType
        ''' <summary> return nothing value</summary>
        ReturnNothing = 0
        ''' <summary>Return DBNull type of value</summary>
        ReturnDBNull = 1
        ''' <summary>Check the type and convert to return the equivalent of the current miniumum type value</summary>
        ReturnDataTypeMini = 2
        ''' <summary>Return Empty/NUll equivalent type depending on the type and missing updates are acommodated</summary>
        ReturnForXMLNode = 3

    End Enum

End Class
