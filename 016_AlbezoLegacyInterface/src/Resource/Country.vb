' Checks a postal code against the formats stored for a country and reports which formats it
' failed. ValidatePostalCode first reads the country's PostalCodeValidation flag. Only if that
' flag is set does it read the country's distinct formats and test the trimmed code against each
' in turn until one fits. Both recordsets share one cleanup path, reached by the normal exit, by
' the early exit for an unknown country and by the error handler.
Imports ADODB
Imports System.Runtime.InteropServices


Namespace Resource
    <ComVisible(True), ClassInterface(ClassInterfaceType.AutoDual), _
     Guid("f849fc5a-e373-4b30-8d1f-14fd4ded9843"), _
     ProgId("CPResource.Country")> Public Class Country
        Inherits Executor

#Region "Declarations"

        Private Const msOBJECT_NAME As String = "Albezo.Resource.Country"

#End Region

#Region "Public Methods"

        ''' <summary>
        ''' Validates a zip code.
        ''' </summary>
        ''' <param name="oDBConnection">Database connection to be used for the call</param>
        ''' <param name="sCountryCode">Country code passed by the caller (string)</param>
        ''' <param name="sZipCode">Zip code passed by the caller (string).</param>
        ''' <param name="sLegalFormat">Valid Postal Codes Country (variable).</param>
        ''' <returns>Boolean</returns>
        Public Function ValidatePostalCode(ByVal oDBConnection As Object _
                , ByVal sCountryCode As String _
                , ByVal sZipCode As String _
                , ByRef sLegalFormat As Object) As Boolean

            Dim rsPostalCode As ADODB.Recordset = Nothing
            Dim rsCountry As ADODB.Recordset = Nothing
            Dim oParameters(0) As Object

            On Error GoTo CatchAllErrors

            Dim sLegalFormatLocal As String
            Dim sZipCodeLocal As String
            Dim sCharInFormat As String
            Dim sCharInZip As String
            Dim iIndex As Short
            ' bInvalid stays False unless a format is actually tested, so every path that tests no
            ' format ends with a True result.
            Dim bInvalid As Boolean = False

            ' An empty country code or a blank zip skips all checks and returns True. In that case
            ' sLegalFormat is left as the caller passed it, because it is only cleared inside this
            ' block.
            If Len(Trim(sZipCode)) <> 0 And Len(sCountryCode) <> 0 Then
                sLegalFormat = ""

                sZipCodeLocal = Trim(sZipCode)
                ' The same parameter, a three-character varchar holding the country code, is
                ' reused for both queries.
                oParameters(0) = New Object() _
                        {"P1", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 3, sCountryCode}

                ' The join to Version keeps only the Country row in the database language, and
                ' deleted countries are ignored.
                Dim sSQL As String = "SELECT c.PostalCodeValidation" & _
                   " FROM Version v WITH (NOLOCK) " & _
                   ", Country c WITH (NOLOCK) " & _
                   " WHERE v.dbLanguage = c.Language" & _
                   " AND c.Deleted = 0 And c.Code=?"

                rsCountry = MainExecute(oDBConnection, msConnectionString, True, sSQL, New Object() {oParameters})
                ' An unknown country counts as valid. The jump to Cleanup skips the final
                ' assignment from bInvalid.
                If rsCountry.EOF Then
                    ValidatePostalCode = True
                    GoTo Cleanup
                End If
                ' When validation is off for the country, the format loop is skipped and the code
                ' is accepted.
                If rsCountry.Fields("PostalCodeValidation").Value Then
                    rsCountry.Close()
                    sSQL = "SELECT DISTINCT Format FROM PostalCode " & _
                            " WITH (NOLOCK)" & _
                           " WHERE CountryCode = ?"
                    rsPostalCode = MainExecute(oDBConnection, msConnectionString, True, sSQL, New Object() {oParameters})

                    ' A country with no PostalCode rows also yields True, since the loop body
                    ' never runs.
                    While Not rsPostalCode.EOF
                        bInvalid = False
                        sLegalFormatLocal = Trim(rsPostalCode.Fields("Format").Value)

                        ' Format characters work as follows: X or x needs an ASCII letter, # needs
                        ' a character IsNumeric accepts, and anything else must match literally.
                        ' For example, format X#X #X# accepts K1A 0B1 but rejects K1A0B1 on length
                        ' alone.
                        If Len(sLegalFormatLocal) <> Len(sZipCodeLocal) Then
                            bInvalid = True
                        Else
                            For iIndex = 1 To Len(sLegalFormatLocal)
                                sCharInFormat = Mid(sLegalFormatLocal, iIndex, 1)
                                sCharInZip = Mid(sZipCodeLocal, iIndex, 1)

                                If sCharInFormat = "X" Or sCharInFormat = "x" Then
                                    If Not (sCharInZip <= "Z" And sCharInZip >= "A") And Not (sCharInZip <= "z" And sCharInZip >= "a") Then
                                        bInvalid = True
                                        Exit For
                                    End If
                                ElseIf sCharInFormat = "#" Then
                                    If Not IsNumeric(sCharInZip) Then
                                        bInvalid = True
                                        Exit For
                                    End If
                                ElseIf sCharInFormat <> sCharInZip Then
                                    bInvalid = True
                                    Exit For
                                End If
                            Next
                        End If
                        ' Each failed format is appended to sLegalFormat, comma-separated, until
                        ' one fits. With formats ##### and #####-#### returned in that order, zip
                        ' 12345-6789 fails the first on length and matches the second, returning
                        ' True with sLegalFormat set to #####. If no format fits, sLegalFormat
                        ' lists them all and the result is False.
                        If bInvalid Then

                            If sLegalFormat <> "" Then
                                sLegalFormat = sLegalFormat + ", "
                            End If
                            sLegalFormat = sLegalFormat + sLegalFormatLocal
                        Else
                            Exit While
                        End If

                        rsPostalCode.MoveNext()

                    End While
                End If
            End If

            ValidatePostalCode = Not bInvalid

Cleanup:    ' Cleanup and exit
            ' The open-state checks matter because rsCountry may already have been closed before
            ' the second query, so each recordset is closed here only if it is still open.
            If Not rsCountry Is Nothing Then
                If rsCountry.State = ADODB.ObjectStateEnum.adStateOpen Then rsCountry.Close()
            End If

            If Not rsPostalCode Is Nothing Then
                If rsPostalCode.State = ADODB.ObjectStateEnum.adStateOpen Then rsPostalCode.Close()
            End If


CleanExit:
            ' Set recordset variable to nothing
            rsPostalCode = Nothing
            rsCountry = Nothing

            Exit Function

' The error is logged before the recordsets are closed. The function value stays as it was,
' normally False unless an earlier step had assigned it.
CatchAllErrors:
            RaiseErrorToEventLog(True)

            If Not rsCountry Is Nothing Then
                If rsCountry.State = ADODB.ObjectStateEnum.adStateOpen Then rsCountry.Close()
            End If


            If Not rsPostalCode Is Nothing Then
                If rsPostalCode.State = ADODB.ObjectStateEnum.adStateOpen Then rsPostalCode.Close()
            End If


            ' Cleanup and exit
            GoTo CleanExit
        End Function

#End Region

    End Class
End Namespace
