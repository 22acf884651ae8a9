''' <summary>
''' Tracks per-feature license usage kept in encrypted, signed LicenseUsage rows. A caller first
''' sets a connection string or connection object through CurConnection or CurObjectConnection, and
''' every method passes both to GetRegistrationKey and MainExecute. Each method reads the row for
''' one FeatureCode. It then keys a fresh Security object with "registrationKey|FeatureCode" and
''' decrypts Keys, Total and Used. It recomputes the signature over those values and compares it
''' with the stored one. ModifyUsage then rewrites Used with a new signature, MaxUsage reports
''' whether Used has reached Total, and GetLicensesAvailable returns the remaining count.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Friend Class License
	
	Private msConnectionString As String
	''' <summary>
	''' Replaced and rekeyed by every method that finds a row, so it only ever holds the key for the
	''' last feature read.
	''' </summary>
	Private cSecurity As Security
	Private oDBConnection As Object
	
	
	''' <summary>
	''' A String value goes to msConnectionString and any other value to oDBConnection; setting one
	''' does not clear the other.
	''' </summary>
	Public WriteOnly Property CurConnection() As Object
		Set(ByVal Value As Object)
			If StrComp(TypeName(Value), "String") = 0 Then
				
				msConnectionString = Value
			Else
				oDBConnection = Value
			End If
			
		End Set
	End Property

	Public WriteOnly Property CurObjectConnection() As Object
		Set(ByVal Value As Object)
			oDBConnection = Value
		End Set
	End Property

	''' <summary>
	''' Returns True once the update has been issued, and also when the feature has no row and the
	''' call is a decrease. It returns False when the feature has no row and the call is an
	''' increase, or when a value fails to decode or the signature check fails; in those failure
	''' cases sRet receives FeatureCode.
	''' </summary>
	Public Function ModifyUsage(ByVal FeatureCode As String, ByRef lCount As Object, ByRef bIncrease As Boolean, ByRef sRet As Object) As Boolean
		Dim iUsed As Integer
		Dim iTotal As Integer
		Dim sSQL As String
		Dim sKey As String
		Dim sSignature As String
		Dim oRst As ADODB.Recordset
		Dim sRegistrationKey As String
		Dim aParam As Object
		
		On Error GoTo ErrorLabel

		ModifyUsage = False
		oRst = New ADODB.Recordset

        ' The registration key goes into both the crypto key and the signed text, so a row written
        ' under another registration key fails the signature check.
        sRegistrationKey = GetRegistrationKey(oDBConnection, msConnectionString)

        ReDim aParam(0)
        ' Each parameter is {name, ADO type 200 = adVarChar, direction 1 = adParamInput, size,
        ' value}.
        aParam(0) = New Object() {"FeatureCode", 200, 1, 3, FeatureCode}

        sSQL = "SELECT * FROM LicenseUsage WITH (NOLOCK)  WHERE FeatureCode = ?"
        oRst = MainExecute(oDBConnection, msConnectionString, True, sSQL, aParam)

        ' EOF and BOF both True means the query returned no rows.
        If oRst.EOF And oRst.BOF Then
            'Couldn't find the feature - return true only when decreasing
            If bIncrease = False Then
                ModifyUsage = True
            End If
            GoTo ExitLabel
        End If
		
		
		cSecurity = New Security
		' For example, registration key R and feature ABC give the key "R|ABC", which must match
		' the key the row was encrypted with.
		cSecurity.GenerateKey(sRegistrationKey & "|" & FeatureCode)
		
		
		With oRst
			.MoveFirst()
			
			sKey = cSecurity.Decrypt(CStr(.Fields("Keys").Value))
			' Decrypt returns vbNullString on failure, and IsNumeric rejects that. An undecodable
			' Total is therefore reported through sRet instead of raising.
			If IsNumeric(cSecurity.Decrypt(CStr(.Fields("Total").Value))) = True Then
				iTotal = CInt(cSecurity.Decrypt(CStr(.Fields("Total").Value)))
			Else
				sRet = FeatureCode
				GoTo ExitLabel
			End If
			
			If IsNumeric(cSecurity.Decrypt(CStr(.Fields("Used").Value))) = True Then
				iUsed = CInt(cSecurity.Decrypt(CStr(.Fields("Used").Value)))
			Else
				sRet = FeatureCode
				GoTo ExitLabel
			End If
			
			' For Total 10, Used 3 and Keys k, the signed text is "R|ABC|10|3|k", so changing any
			' one stored field breaks the match.
			If Not .Fields("Signature").Value = cSecurity.GenerateSignature(sRegistrationKey & "|" & FeatureCode & "|" & CStr(iTotal) & "|" & CStr(iUsed) & "|" & sKey) Then
				sRet = FeatureCode
				ModifyUsage = False
				GoTo ExitLabel
			End If

            ' lCount is an Object, so the arithmetic is late bound. For example, Used 3 with
            ' lCount 2 becomes 5 on an increase or 1 on a decrease.
            If bIncrease Then
                iUsed = iUsed + lCount
            Else
                iUsed = iUsed - lCount
            End If

            ' Only Used changes, so Total and Keys are not rewritten, but the signature must be
            ' rebuilt over the new Used for later reads to verify.
            sSignature = cSecurity.GenerateSignature(sRegistrationKey & "|" & FeatureCode & "|" & CStr(iTotal) & "|" & CStr(iUsed) & "|" & sKey)

            sSQL = "Update LicenseUsage SET Used = ?, Signature = ? WHERE FeatureCode = ?"

            ReDim aParam(2)
            aParam(0) = New Object() {"Used", 200, 1, 255, cSecurity.Encrypt(CStr(iUsed))}
            aParam(1) = New Object() {"Signature", 200, 1, Len(sSignature), sSignature}
            aParam(2) = New Object() {"FeatureCode", 200, 1, 3, FeatureCode}
            MainExecute(oDBConnection, msConnectionString, True, sSQL, aParam)

            ModifyUsage = True

        End With

' Every early exit lands here, so the function returns whatever ModifyUsage held at that point.
ExitLabel:
        oRst.Close()
        oRst = Nothing
        Exit Function
		
' ModifyUsage is still False for any failure before the update completes.
ErrorLabel: 
		If Not oRst Is Nothing Then
            If oRst.State = ADODB.ObjectStateEnum.adStateOpen Then oRst.Close()
			oRst = Nothing
		End If
		
		RaiseErrorToEventLog(True)
		
	End Function
	''' <summary>
	''' Unlike the sRet overload, this version returns False for a missing row in either direction.
	''' With no IsNumeric guard, CInt on an undecodable value raises and goes to ErrorLabel.
	''' </summary>
	Public Function ModifyUsage(ByVal FeatureCode As String, ByRef lCount As Object, ByRef bIncrease As Boolean) As Boolean
		Dim iUsed As Integer
		Dim iTotal As Integer
		Dim sSQL As String
		Dim sKey As String
		Dim sSignature As String
		Dim oRst As ADODB.Recordset
		Dim sRegistrationKey As String
		Dim aParam As Object
		
		On Error GoTo ErrorLabel
		
		ModifyUsage = False
		oRst = New ADODB.Recordset
		
		sRegistrationKey = GetRegistrationKey(oDBConnection, msConnectionString)
		
        ReDim aParam(0)
        aParam(0) = New Object() {"FeatureCode", 200, 1, 3, FeatureCode}

        sSQL = "SELECT * FROM LicenseUsage WITH (NOLOCK)  WHERE FeatureCode = ?"
        oRst = MainExecute(oDBConnection, msConnectionString, True, sSQL, aParam)
		
		If oRst.EOF And oRst.BOF Then
			GoTo ExitLabel
		End If
		
		cSecurity = New Security
		cSecurity.GenerateKey(sRegistrationKey & "|" & FeatureCode)
		
		With oRst
			.MoveFirst()
			
			sKey = cSecurity.Decrypt(CStr(.Fields("Keys").Value))
			iTotal = CInt(cSecurity.Decrypt(CStr(.Fields("Total").Value)))
			iUsed = CInt(cSecurity.Decrypt(CStr(.Fields("Used").Value)))
			
			If Not .Fields("Signature").Value = cSecurity.GenerateSignature(sRegistrationKey & "|" & FeatureCode & "|" & CStr(iTotal) & "|" & CStr(iUsed) & "|" & sKey) Then
				' A signature mismatch shows a modal message and returns False, blocking the
				' caller until the message is dismissed.
				MsgBox("License Usage has been tampered with" & Space(10), MsgBoxStyle.Exclamation)
				GoTo ExitLabel
			End If

            If bIncrease Then
                iUsed = iUsed + lCount
            Else
                iUsed = iUsed - lCount
            End If
			
			sSignature = cSecurity.GenerateSignature(sRegistrationKey & "|" & FeatureCode & "|" & CStr(iTotal) & "|" & CStr(iUsed) & "|" & sKey)
			
			sSQL = "Update LicenseUsage SET Used = ?, Signature = ? WHERE FeatureCode = ?"

            ReDim aParam(2)
			aParam(0) = New Object() {"Used", 200, 1, 255, cSecurity.Encrypt(CStr(iUsed))}
            aParam(1) = New Object() {"Signature", 200, 1, Len(sSignature), sSignature}
            aParam(2) = New Object() {"FeatureCode", 200, 1, 3, FeatureCode}
            MainExecute(oDBConnection, msConnectionString, True, sSQL, aParam)
            ModifyUsage = True
			
		End With
		
ExitLabel:
		oRst.Close()
		oRst = Nothing
		Exit Function
		
ErrorLabel: 
		
		If Not oRst Is Nothing Then
            If oRst.State = ADODB.ObjectStateEnum.adStateOpen Then oRst.Close()
			oRst = Nothing
		End If
		
		RaiseErrorToEventLog(True)
		
	End Function
	''' <summary>
	''' Returns False only when the row exists, decodes, verifies and has Used below Total. A
	''' missing row, a decode failure or a tampered row all report True, and the last two also set
	''' sRet to FeatureCode.
	''' </summary>
	Public Function MaxUsage(ByVal FeatureCode As String, ByRef sRet As Object) As Boolean
		Dim iTotal As Integer
		Dim iUsed As Integer
		
		Dim sSQL As String
		Dim sKey As String
		
		Dim oRst As ADODB.Recordset
		Dim sRegistrationKey As String
		Dim aParam(0) As Object
		
		' Defaulting to True makes every early exit and every error report the limit as reached.
		MaxUsage = True
		
		On Error GoTo ErrorLabel
		
		oRst = New ADODB.Recordset
		
		sRegistrationKey = GetRegistrationKey(oDBConnection, msConnectionString)
		
		
		sSQL = "SELECT * FROM LicenseUsage  WITH (NOLOCK) WHERE FeatureCode = ?"
		aParam(0) = New Object() {"FeatureCode", 200, 1, 3, FeatureCode}
		
		oRst = MainExecute(oDBConnection, msConnectionString, True, sSQL, New Object() {aParam})
		
		If oRst.EOF And oRst.BOF Then
			GoTo ExitLabel
		End If
		
		cSecurity = New Security
		cSecurity.GenerateKey(sRegistrationKey & "|" & FeatureCode)
		
		With oRst
			.MoveFirst()
			
			sKey = cSecurity.Decrypt(CStr(.Fields("Keys").Value))
			
			If IsNumeric(cSecurity.Decrypt(CStr(.Fields("Total").Value))) = True Then
				iTotal = CInt(cSecurity.Decrypt(CStr(.Fields("Total").Value)))
			Else
				sRet = FeatureCode
				GoTo ExitLabel
			End If
			
			If IsNumeric(cSecurity.Decrypt(CStr(.Fields("Used").Value))) = True Then
				iUsed = CInt(cSecurity.Decrypt(CStr(.Fields("Used").Value)))
			Else
				sRet = FeatureCode
				GoTo ExitLabel
			End If
			
			' The signature check takes precedence, so a tampered row reports the limit as reached
			' even if its Used is low.
			If Not .Fields("Signature").Value = cSecurity.GenerateSignature(sRegistrationKey & "|" & FeatureCode & "|" & CStr(iTotal) & "|" & CStr(iUsed) & "|" & sKey) Then
				sRet = FeatureCode
			ElseIf iUsed < iTotal Then 
				MaxUsage = False
			End If
		End With
		
ExitLabel: 
		oRst.Close()
		oRst = Nothing
		Exit Function
		
ErrorLabel: 
		
		If Not oRst Is Nothing Then
            If oRst.State = ADODB.ObjectStateEnum.adStateOpen Then oRst.Close()
			oRst = Nothing
		End If
		
		RaiseErrorToEventLog(True)
	End Function
	
	''' <summary>
	''' Same test as the sRet overload, but a tampered row exits silently with True, and undecodable
	''' numbers raise into ErrorLabel.
	''' </summary>
	Public Function MaxUsage(ByVal FeatureCode As String) As Boolean
		Dim iTotal As Integer
		Dim iUsed As Integer
		
		Dim sSQL As String
		Dim sKey As String
		
		Dim oRst As ADODB.Recordset
		Dim sRegistrationKey As String
		Dim aParam(0) As Object
		
		MaxUsage = True
		
		On Error GoTo ErrorLabel
		
		oRst = New ADODB.Recordset
		
		sRegistrationKey = GetRegistrationKey(oDBConnection, msConnectionString)
		
		
		sSQL = "SELECT * FROM LicenseUsage  WITH (NOLOCK) WHERE FeatureCode = ?"
		aParam(0) = New Object() {"FeatureCode", 200, 1, 3, FeatureCode}
		
		oRst = MainExecute(oDBConnection, msConnectionString, True, sSQL, New Object() {aParam})
		
		
		If oRst.EOF And oRst.BOF Then
			GoTo ExitLabel
		End If
		
		cSecurity = New Security
		cSecurity.GenerateKey(sRegistrationKey & "|" & FeatureCode)
		
		With oRst
			.MoveFirst()
			
			sKey = cSecurity.Decrypt(CStr(.Fields("Keys").Value))
			iTotal = CInt(cSecurity.Decrypt(CStr(.Fields("Total").Value)))
			iUsed = CInt(cSecurity.Decrypt(CStr(.Fields("Used").Value)))
			
			If Not .Fields("Signature").Value = cSecurity.GenerateSignature(sRegistrationKey & "|" & FeatureCode & "|" & CStr(iTotal) & "|" & CStr(iUsed) & "|" & sKey) Then
				GoTo ExitLabel
			ElseIf iUsed < iTotal Then 
				MaxUsage = False
			End If
		End With
		
ExitLabel:
		oRst.Close()
		oRst = Nothing
		Exit Function
		
ErrorLabel: 
		
		If Not oRst Is Nothing Then
            If oRst.State = ADODB.ObjectStateEnum.adStateOpen Then oRst.Close()
			oRst = Nothing
		End If
		
		RaiseErrorToEventLog(True)
	End Function
	
	''' <summary>
	''' Returns Total minus Used, floored at 0. It also returns 0 for a missing row, a signature
	''' mismatch or any error.
	''' </summary>
	Public Function GetLicensesAvailable(ByVal FeatureCode As String) As Integer
		Dim iTotal As Integer
		Dim iUsed As Integer
		
		Dim sSQL As String
		
		Dim sKey As String
        Dim oRst As ADODB.Recordset
        Dim aParam(0) As Object
		Dim sRegistrationKey As String
		
		On Error GoTo ErrorLabel
		
		GetLicensesAvailable = 0
		oRst = New ADODB.Recordset
		
		
		sRegistrationKey = GetRegistrationKey(oDBConnection, msConnectionString)
		
        sSQL = "SELECT * FROM LicenseUsage WITH (NOLOCK)  WHERE FeatureCode = ?"
        aParam(0) = New Object() {"FeatureCode", 200, 1, 3, FeatureCode}
        oRst = MainExecute(oDBConnection, msConnectionString, True, sSQL, New Object() {aParam})

        If oRst.EOF And oRst.BOF Then
            GoTo ExitLabel
        End If
			
			cSecurity = New Security
			cSecurity.GenerateKey(sRegistrationKey & "|" & FeatureCode)
			
			With oRst
				.MoveFirst()
				
				sKey = cSecurity.Decrypt(CStr(.Fields("Keys").Value))
				iTotal = CInt(cSecurity.Decrypt(CStr(.Fields("Total").Value)))
				iUsed = CInt(cSecurity.Decrypt(CStr(.Fields("Used").Value)))
				
				If .Fields("Signature").Value = cSecurity.GenerateSignature(sRegistrationKey & "|" & FeatureCode & "|" & CStr(iTotal) & "|" & CStr(iUsed) & "|" & sKey) Then
					
					' For example, Total 10 with Used 7 gives 3, and Used 12 gives 0 instead of
					' -2.
					If iUsed >= iTotal Then
						GetLicensesAvailable = 0
					Else
						GetLicensesAvailable = iTotal - iUsed
					End If
					
					
				End If
				
			End With
ExitLabel:
			oRst.Close()
			oRst = Nothing
			Exit Function
			
ErrorLabel: 
            If Not oRst Is Nothing Then
                If oRst.State = ADODB.ObjectStateEnum.adStateOpen Then oRst.Close()
                oRst = Nothing
            End If
			
			GetLicensesAvailable = 0
			RaiseErrorToEventLog(True)
			
		End Function
	End Class
