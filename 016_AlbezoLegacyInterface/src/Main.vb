''' <summary>
''' Shared helpers for reading the registration key, rewriting keyword values in a connection
''' string, making a random four-digit password and releasing ADO command and recordset objects.
''' Most of them route errors to RaiseErrorToEventLog.
''' </summary>
Friend Module Main
    '****************************************************************
    '* Get the Registration Key
    '****************************************************************
    Public Function GetRegistrationKey(ByVal oDBConnection As Object, ByVal ConnectionString As Object) As String

        On Error GoTo ErrorLabel

        Dim oRst As ADODB.Recordset = Nothing
        Dim sSQL As String

        ' The function stays Nothing when the Registration table is empty or the query fails.
        GetRegistrationKey = Nothing
        sSQL = "SELECT RegistrationKey from Registration WITH (NOLOCK) "

        oRst = MainExecute(oDBConnection, ConnectionString, True, sSQL)

        If Not (oRst.EOF And oRst.BOF) Then
            ' Only the first row's key is used if the table holds several.
            oRst.MoveFirst()
            GetRegistrationKey = CStr(oRst.Fields("RegistrationKey").Value)
        End If

        oRst.Close()
        oRst = Nothing
        Exit Function

ErrorLabel:
        If Not oRst Is Nothing Then
            If oRst.State = ADODB.ObjectStateEnum.adStateOpen Then oRst.Close()
            oRst = Nothing
        End If

        RaiseErrorToEventLog(True)
        Exit Function

    End Function
    '****************************************************************
    '* Replace String (dev function)
    '****************************************************************
    Public Function ReplaceString(ByRef sSource As String, ByRef sFindString As String, ByRef sEndString As String, ByRef sReplaceString As String)
        Dim lBegin As Integer
        Dim lEnd As Integer
        Dim sTemp As String
        On Error GoTo ErrorLabel
        ' Finds the first case-insensitive match of sFindString and takes text from there up to,
        ' but not including, sEndString (or to the end of the string). It then replaces every
        ' occurrence of that text. For example, "uid=bob;pwd=x" with "uid=" and ";" gives
        ' "uid=;pwd=x". If there is no match, sSource is returned unchanged.
        lBegin = InStr(1, sSource, sFindString, CompareMethod.Text)
        If lBegin = 0 Then
            ReplaceString = sSource
            Exit Function
        End If
        lEnd = InStr(lBegin, sSource, sEndString, CompareMethod.Text)
        If lEnd > 0 Then
            sTemp = Mid$(sSource, lBegin, lEnd - lBegin)
        Else
            lEnd = 0
            sTemp = Mid$(sSource, lBegin)
        End If
        ReplaceString = Replace(sSource, sTemp, sReplaceString, , , CompareMethod.Text)


        Exit Function
ErrorLabel:
        RaiseErrorToEventLog(True)
        Exit Function
    End Function

    '****************************************************************
    '* Replace DSN User (dev function)
    '****************************************************************
    Public Function ReplaceDSNUser(ByVal sConnectionString As String) As String
        Dim sTemp As String
        Dim sPwd As String
        On Error GoTo ErrorLabel

        ' Empties the uid value, turns a password= or pwd= entry into an empty pwd=, and sets an
        ' existing Trusted_Connection entry to Yes. No entry is added when a keyword is absent.
        sTemp = ReplaceString(sConnectionString, "uid=", ";", "uid=")
        ' InStr returns the match position, so any nonzero position counts as True.
        If InStr(1, sTemp, "password=", CompareMethod.Text) Then
            sPwd = "password="
        Else
            sPwd = "pwd="
        End If
        sTemp = ReplaceString(sTemp, sPwd, ";", "pwd=")
        sTemp = ReplaceString(sTemp, "Trusted_Connection=", ";", "Trusted_Connection=Yes")

        ReplaceDSNUser = sTemp
        Exit Function

ErrorLabel:
        RaiseErrorToEventLog(True)
        Exit Function
    End Function

    '****************************************************************
    '* Create Password
    '****************************************************************
    Public Function CreatePassword() As String
        Dim abBytes(3) As Byte
        Using oRng As New System.Security.Cryptography.RNGCryptoServiceProvider()
            oRng.GetBytes(abBytes)
        End Using
        ' Four random bytes form a UInt32, and the last four decimal digits are kept with zero
        ' padding. For example, 123456 gives "3456" and 42 gives "0042".
        CreatePassword = (BitConverter.ToUInt32(abBytes, 0) Mod 10000UI).ToString("0000")
    End Function

    Public Sub DeallocateObjects(ByRef Cmd As ADODB.Command, ByRef Rst As ADODB.Recordset)
        ' Resume Next lets either argument be Nothing. Because both are ByRef, the caller's
        ' variables end up as Nothing.
        On Error Resume Next
        Rst.ActiveConnection = Nothing
        Rst = Nothing
        Cmd.ActiveConnection = Nothing
        Cmd = Nothing
    End Sub

End Module
