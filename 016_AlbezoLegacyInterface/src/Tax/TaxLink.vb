Option Explicit On

Imports Microsoft.VisualBasic.Compatibility
Imports Albezo.LegacyInterface.Common

Namespace Tax
    ''' <summary>
    ''' TaxLink/Tax_ProductBillLink Interface
    ''' </summary>
    ''' <remarks></remarks>
    <System.Runtime.InteropServices.Guid("8286cbe2-b9fb-4c12-8f81-c74b6fd436b7"), System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual), System.Runtime.InteropServices.ComVisible(True), System.Runtime.InteropServices.ProgId("CPTax.TaxLink")> _
    Public Class TaxLink
        Inherits DBConnectedObject
        '********************************************************************************************
        '*	Module Name: TaxLink Module
        '*
        '*	Description: All of the remote TaxLink code is encapsulated within this class	
        '*
        '********************************************************************************************

        Const msOBJECT_NAME As String = "Albezo.TaxLink.Main"

        Private Function QuoteIdentifier(ByVal sName As String) As String
            Return "[" & Replace(sName, "]", "]]") & "]"
        End Function

        Public Function AddTaxLink(ByVal oDBConnection As Object, _
                                    ByVal sTableName As String, _
                                    ByVal sCreatedBy As String, _
                                    ByVal ParamArray avParameters() As Object) As String
            '*******************************************************************************************
            '*  Function Name: AddTaxLink
            '*
            '*	Description:	Adds a record in a Child Table that points to TaxLink
            '* 
            '*  Parameters:
            '*      oDBConnection   : Database connection object
            '*      sTableName      : Name of Child Table that points to TaxLink
            '*      sCreatedBy      : User's Id that created the tax link
            '*      avParameters    :  The INSERT params, as parameter array
            '*
            '*	Returns:		Tax Link ID
            '*******************************************************************************************

            On Error GoTo ProcError

            Dim sSQL As String = String.Empty
            Dim sADO As String = String.Empty
            Dim sTaxLinkId As String = String.Empty
            Dim sID As String = String.Empty
            Dim i As Short
            Dim oParms As Object
            Dim c As Short

            If Len(sCreatedBy) = 0 Or Len(sTableName) = 0 Then
                AddTaxLink = ""
                Exit Function
            End If

            sID = QuoteIdentifier(sTableName & "Id")

            If UBound(avParameters) > -1 Then
                sSQL = "("
                sADO = "("
                For i = LBound(avParameters) To UBound(avParameters)
                    c = CShort(c + 1)
                    sSQL = sSQL & QuoteIdentifier(CStr(avParameters(i)(0))) & ", "
                    sADO = sADO & "?, "
                Next i
                sSQL = sSQL & sID & ", CreatedBy, CreatedOn)"
                sADO = sADO & "?, ?, GetDate())"
                sSQL = "INSERT INTO " & QuoteIdentifier(sTableName) & " " & sSQL & " VALUES " & sADO
            End If

            If Len(sSQL) = 0 Then
                AddTaxLink = ""
                Exit Function
            End If

            sTaxLinkId = GetUniqueId()

            'turn the input parameters into ADO parms
            oParms = ASPParmTOADOParm(avParameters)
            'add the new ADO parameters to the collection
            i = CShort(UBound(oParms))
            ReDim Preserve oParms(i + 2)
            oParms(i + 1) = New Object() {"TaxLinkId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sTaxLinkId}
            oParms(i + 2) = New Object() {"CreatedBy", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sCreatedBy}

            'run the insert command
            MainExecute(oDBConnection, msConnectionString, True, sSQL, oParms)

            Return sTaxLinkId

ProcError:
            RaiseErrorToEventLog(True)
            Exit Function

        End Function

        Public Function AddProductTaxLink(ByVal oDBConnection As Object, _
                                    ByVal ParamArray avParameters() As Object) As String
            '*******************************************************************************************
            '*  Function Name: AddProductTaxLink()
            '*
            '*	Description: insert a record into Tax_ProductBillLink for particular billing product and return taxlink id
            '* 
            '*  Parameters:
            '*      oDBConnection   : Database connection object
            '*      avParameters    :  The INSERT params, as parameter array
            '*
            '*	Returns:		TaxLinkId
            '*******************************************************************************************
            On Error GoTo ProcError
            Dim oRS As ADODB.Recordset = New ADODB.Recordset
            Dim oParms As Object
            Dim sTaxLinkId As String = String.Empty

            'turn the input parameters into ADO parms
            oParms = ASPParmTOADOParm(avParameters)

            oRS = MainExecuteSP(oDBConnection, msConnectionString, True, "Tax_ProductBillLink", oParms)
            If (oRS.State = ADODB.ObjectStateEnum.adStateOpen) Then
                If (Not oRS.EOF) Then
                    sTaxLinkId = CStr(oRS.Fields(0).Value)
                    oRS.MoveNext()
                    While (Not oRS.EOF)
                        sTaxLinkId = sTaxLinkId & ", " & oRS.Fields(0).Value
                        oRS.MoveNext()
                    End While
                End If
                oRS.Close()
                oRS = Nothing
            End If

            If Len(sTaxLinkId) Then
                Return sTaxLinkId
            End If
            Return "1"
            'if error occured
ProcError:
            If Not oRS Is Nothing Then
                If oRS.State = ADODB.ObjectStateEnum.adStateOpen Then oRS.Close()
                oRS = Nothing
            End If
            RaiseErrorToEventLog(True)
            oRS = Nothing
            Return sTaxLinkId
        End Function

        Public Function UpdateTaxLink(ByVal oDBConnection As Object, _
                                    ByVal sTableName As String, _
                                    ByVal sTaxLinkId As String, _
                                    ByVal sUpdatedBy As String, _
                                    ByVal ParamArray avParameters() As Object) As Integer
            '*******************************************************************************************
            '*  Function Name: UpdateTaxLink
            '*
            '*	Description:	Updates a record in a Child Table that points to TaxLink
            '* 
            '*  Parameters:
            '*      oDBConnection   : Database connection object
            '*      sTableName      : Name of Child Table that points to TaxLink
            '*      sTaxLinkId      : Unique Id corresponding to the given tax link
            '*      sUpdatedBy      : User's Id that updated the tax link
            '*      avParameters    :  The UPDATE params, as parameter array
            '*
            '*	Returns:		0 		: Success
            '*                  others  : Error (Error Message)
            '*******************************************************************************************

            On Error GoTo ProcError

            Dim sSQL As String = String.Empty
            Dim oParms As Object
            Dim i As Short
            Dim c As Short

            If Len(sTaxLinkId) = 0 Or Len(sUpdatedBy) = 0 Or Len(sTableName) = 0 Then
                UpdateTaxLink = -1
                Exit Function
            End If

            If UBound(avParameters) > -1 Then
                For i = LBound(avParameters) To UBound(avParameters)
                    c = CShort(c + 1)
                    sSQL = sSQL & QuoteIdentifier(CStr(avParameters(i)(0))) & " = ?, "
                Next i
                sSQL = "UPDATE " & QuoteIdentifier(sTableName) & " SET " & sSQL & "UpdatedBy = ?, UpdatedOn = GetDate() WHERE " & QuoteIdentifier(sTableName & "Id") & " = ?"
            End If

            If Len(sSQL) = 0 Then
                UpdateTaxLink = -1
                Exit Function
            End If

            'turn the input parameters into ADO parms
            oParms = ASPParmTOADOParm(avParameters)

            'add the new ADO parameters to the collection
            i = CShort(UBound(oParms))
            ReDim Preserve oParms(i + 2)
            oParms(i + 1) = New Object() {"UpdatedBy", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sUpdatedBy}
            oParms(i + 2) = New Object() {"TaxLinkId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sTaxLinkId}

            'run the update command
            MainExecute(oDBConnection, msConnectionString, True, sSQL, oParms)

            Exit Function

ProcError:
            UpdateTaxLink = -1
            RaiseErrorToEventLog(True)

        End Function

        Public Function LoadXMLbySP(ByVal oDBConnection As Object, _
                                    ByVal sTaxLinkId As String, _
                                    ByVal sXMLSP As String, _
                                    ByVal ParamArray avParameters() As Object) As String

            '*******************************************************************************************
            '*  Function Name: LoadXMLbySP
            '*
            '*	Description:	Returns XML Based on TaxLinkId
            '* 
            '*  Parameters:
            '*      oDBConnection   : Database connection object
            '*      sTaxLinkId    : TaxLinkId
            '*      sXMLSP          : Name of the stored procedure that returns the XML to load
            '*      avParameters    : The SP params, as parameter array
            '*
            '*	Returns:		Returns XML Based on TaxLinkId
            '*******************************************************************************************

            'validate input parameters
            On Error GoTo ProcError

            Dim rcParameters(0) As Object
            Dim oParms As Object


            If Len(sXMLSP) = 0 Then
                LoadXMLbySP = String.Empty
                Exit Function
            End If

            If Len(sTaxLinkId) = 0 Then

                oParms = ASPParmTOADOParm(avParameters)
                LoadXMLbySP = MainExecuteSPString(oDBConnection, msConnectionString, True, sXMLSP, "", oParms)
                Exit Function

            End If
            rcParameters(0) = New Object() {"TaxLinkId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, Nothing, sTaxLinkId}
            LoadXMLbySP = MainExecuteSPString(oDBConnection, msConnectionString, True, sXMLSP, "", New Object() {rcParameters})
            Exit Function

ProcError:
            RaiseErrorToEventLog(True)

        End Function

    End Class
End Namespace
