' Reads the per-type field configuration for portfolio management from the database. For a given
' type and language, one method fills six ByRef caption slots and the other fills six ByRef flags,
' each matching recordset rows by an Item value of the type name followed by Code1 to Code3 or
' Text1 to Text3. Both run a stored procedure through the inherited MainExecuteSP and walk the
' rows. They return ERROR_VALUE on empty input or failure and close any still-open recordset on
' the error path.
Option Explicit On

Imports System.Runtime.InteropServices
Imports ADODB

Namespace PortfolioManagement

    <ComVisible(True)> _
    <ClassInterface(ClassInterfaceType.AutoDual)> _
    <Guid("433a323b-cdb8-4a69-a463-4bf3efa6285e")> _
    <ProgId("CPPM.PortfolioManagement")> _
    Public Class PortfolioManagement

        Inherits Executor

        Private Const msOBJECT_NAME As String = "Albezo.PortfolioManagement"

        ''' <summary>
        ''' On success the Integer result is never assigned, so it stays at its default of zero.
        ''' Each caption argument is written only when a matching row arrives; arguments without a
        ''' row keep whatever the caller passed in.
        ''' </summary>
        Public Function GetCodeTextCaptions(ByVal oDBConnection As Object, ByVal sType As String, ByVal sLanguage As String, ByRef sCode1Caption As Object, ByRef sCode2Caption As Object, ByRef sCode3Caption As Object, ByRef sText1Caption As Object, ByRef sText2Caption As Object, ByRef sText3Caption As Object) As Integer

            Const PROCEDURE_NAME As String = msOBJECT_NAME & ".GetCodeTextCaptions"

            Dim ParameterInfo(2) As Object
            Dim oRecordset As Recordset
            Dim sCaption As String
            Dim sBoolean As Boolean = False

            ' UCase makes the profile match case-insensitive, so "itd" also sets the flag. This
            ' lookup runs before On Error is set up, so an error here is not handled by BADERROR.
            If UCase(ApplicationSettings.GetApplicationProperty("CompanyProfile")) = "ITD" Then
                sBoolean = True
            End If

            On Error GoTo BADERROR

            ' Either empty argument ends the call with ERROR_VALUE, without a database call and
            ' without touching any ByRef argument.
            If Len(sLanguage) = 0 Or Len(sType) = 0 Then
                GetCodeTextCaptions = ERROR_VALUE
                Exit Function
            End If

            'Call Main Execute Module (which calls the stored procedure)
            ParameterInfo(0) = New Object() {"Language", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 3, VB2SQLString(sLanguage)}
            ' Language and type are sent with fixed sizes of 3 and 15 characters, as wide and
            ' narrow strings respectively.
            ParameterInfo(1) = New Object() {"Type", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 15, VB2SQLString(sType)}
            ' The company-profile check above decides this flag, so the same type and language can
            ' yield different captions for the ITD profile.
            ParameterInfo(2) = New Object() {"ITDFlag", DataTypeEnum.adBoolean, ParameterDirectionEnum.adParamInput, Nothing, sBoolean}
            oRecordset = MainExecuteSP(oDBConnection, msConnectionString, True, "MTS_GetCodeTextCaptions", New Object()() {ParameterInfo})

            ' Rows are read in order. If two rows carry the same Item, the later caption
            ' overwrites the earlier one.
            Do While Not oRecordset.EOF

                sCaption = (oRecordset.Fields("Caption").Value() & Nothing)

                ' Concatenating with Nothing turns the field value into a String before the
                ' comparison. For example, with sType "Project" a row whose Item is "ProjectText2"
                ' fills sText2Caption. Items outside the six patterns match no Case and are
                ' skipped.
                Select Case (oRecordset.Fields("Item").Value() & Nothing)

                    Case sType & "Code1"
                        sCode1Caption = sCaption
                    Case sType & "Code2"
                        sCode2Caption = sCaption
                    Case sType & "Code3"
                        sCode3Caption = sCaption
                    Case sType & "Text1"
                        sText1Caption = sCaption
                    Case sType & "Text2"
                        sText2Caption = sCaption
                    Case sType & "Text3"
                        sText3Caption = sCaption

                End Select

                oRecordset.MoveNext()

            Loop

            oRecordset.Close()

            oRecordset = Nothing

            Exit Function

BADERROR:

            'Set error number and error constants
            GetCodeTextCaptions = ERROR_VALUE

            If Err.Number <> 0 Then
                RaiseErrorToEventLog(True)
            End If

            'we got here because of an error so we may actually have
            'something to close.  don't want to mess up the error info
            'or anything else.

            If Not oRecordset Is Nothing Then
                ' The recordset may be Nothing or already closed, depending on where the error
                ' happened, so it is closed only if it is still open.
                If oRecordset.State = ADODB.ObjectStateEnum.adStateOpen Then
                    oRecordset.Close()
                End If
                oRecordset = Nothing
            End If

        End Function

        ''' <summary>
        ''' The same row-matching scheme as GetCodeTextCaptions, but each ByRef argument receives a
        ''' Boolean taken from the UnUsed column. The Integer result is likewise left at zero on
        ''' success.
        ''' </summary>
        Public Function IsCodeTextUnUsed(ByVal oDBConnection As Object, ByVal sType As String, ByVal sLanguage As String, ByRef bCode1Used As Object, ByRef bCode2Used As Object, ByRef bCode3Used As Object, ByRef bText1Used As Object, ByRef bText2Used As Object, ByRef bText3Used As Object) As Integer

            Const PROCEDURE_NAME As String = msOBJECT_NAME & ".IsCodeTextUnUsed"

            Dim ParameterInfo(2) As Object
            Dim oRecordset As Recordset
            Dim bBoolean As Boolean

            On Error GoTo BADERROR

            If Len(sLanguage) = 0 Or Len(sType) = 0 Then
                IsCodeTextUnUsed = ERROR_VALUE
                Exit Function
            End If

            'Call Main Execute Module (which calls the stored procedure)
            ParameterInfo(0) = New Object() {"Language", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 3, VB2SQLString(sLanguage)}
            ParameterInfo(1) = New Object() {"Type", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 15, VB2SQLString(sType)}
            ' Mandatory is always sent as False from this method.
            ParameterInfo(2) = New Object() {"Mandatory", DataTypeEnum.adBoolean, ParameterDirectionEnum.adParamInput, Nothing, False}
            oRecordset = MainExecuteSP(oDBConnection, msConnectionString, True, "MTS_GetCodeTextMandatoryUnused", New Object()() {ParameterInfo})

            Do While Not oRecordset.EOF

                ' A non-numeric or null UnUsed value counts as False. A numeric value counts as
                ' True when it is not zero, so "2" gives True and "0" gives False. A value outside
                ' the Short range makes CShort raise an error, which goes to BADERROR.
                If IsNumeric(oRecordset.Fields("UnUsed").Value()) Then
                    If CShort(oRecordset.Fields("UnUsed").Value()) <> 0 Then
                        bBoolean = True
                    Else
                        bBoolean = False
                    End If
                Else
                    bBoolean = False
                End If

                ' With sType "Project", an Item of "ProjectCode3" sets bCode3Used. Unmatched items
                ' are ignored, and duplicates leave the last row's flag in place.
                Select Case (oRecordset.Fields("Item").Value() & Nothing)

                    Case sType & "Code1"
                        bCode1Used = bBoolean
                    Case sType & "Code2"
                        bCode2Used = bBoolean
                    Case sType & "Code3"
                        bCode3Used = bBoolean
                    Case sType & "Text1"
                        bText1Used = bBoolean
                    Case sType & "Text2"
                        bText2Used = bBoolean
                    Case sType & "Text3"
                        bText3Used = bBoolean

                End Select

                oRecordset.MoveNext()

            Loop

            oRecordset.Close()

            oRecordset = Nothing

            Exit Function

BADERROR:

            'Set error number and error constants
            IsCodeTextUnUsed = ERROR_VALUE

            If Err.Number <> 0 Then
                RaiseErrorToEventLog(True)
            End If

            'we got here because of an error so we may actually have
            'something to close.  don't want to mess up the error info
            'or anything else.

            If Not oRecordset Is Nothing Then
                If oRecordset.State = ADODB.ObjectStateEnum.adStateOpen Then
                    oRecordset.Close()
                End If
                oRecordset = Nothing
            End If

        End Function

    End Class

End Namespace
