''' <summary>
''' Thin wrapper over an ICPSecurity crypto object created in the constructor. License calls
''' GenerateKey before using Encrypt, Decrypt or GenerateSignature on a new instance. Every input is
''' trimmed before being passed on. On failure, Encrypt, Decrypt and GenerateSignature return
''' vbNullString. Encrypt and GenerateSignature also report the error to the event log, while
''' Decrypt stays silent, which lets callers test the result with IsNumeric.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Friend Class Security
	'**********************************************************
	'Non-public variables
	
	Private mSignature As String
	Private mEncryptionKey As String
	Private mDecryptionKey As String
	Private mCryptoAPI As Albezo.CommonServices.ICPSecurity

	Public Function Encrypt(ByVal sString As String) As String
		On Error GoTo ErrorLabel
		
		' Trimming means leading or trailing spaces in the input never change the output.
		Encrypt = mCryptoAPI.Encrypt(Trim(sString))
		
		Exit Function
		
ErrorLabel: 
		Encrypt = vbNullString
		RaiseErrorToEventLog(True)
	End Function
	Public Function Decrypt(ByVal sString As String) As String
		On Error GoTo ErrorLabel
		
		Decrypt = mCryptoAPI.Decrypt(Trim(sString))
		
		Exit Function
ErrorLabel: 
		' No event-log call here, so a bad ciphertext simply yields vbNullString.
		Decrypt = vbNullString
	End Function
	
	Public Function GenerateSignature(ByVal OriginalString As String) As String
		On Error GoTo ErrorLabel
		
		GenerateSignature = mCryptoAPI.GenerateSignature(Trim(OriginalString))
		
		Exit Function
ErrorLabel: 
		GenerateSignature = vbNullString
		RaiseErrorToEventLog(True)
	End Function
	
	Public Sub GenerateKey(ByVal EncryptionString As String)
		' There is no error handler here, so a key failure propagates to the caller's handler.
		mCryptoAPI.GenerateKey(EncryptionString)
	End Sub
	
	'**********************************************************
	
	'**********************************************************
	'Non-public functions
	
	'Add leading zeros to string.  If ilength = 0 then just
	'return the original string
	Private Function LeadingZero(ByVal sdata As String, ByVal ilength As Short) As String
		' For example, "42" with ilength 5 gives "00042". A string already at least ilength long
		' is returned unchanged.
		LeadingZero = sdata
		If ilength <> 0 Then
			Dim iZeros As Short
            iZeros = ilength - Len(sdata)
			If iZeros > 0 Then
				LeadingZero = New String("0"c, iZeros) & sdata
			End If
		End If
	End Function
	'**********************************************************
	
	'**********************************************************
	'Set up/tear down functions
	
	Private Sub Class_Initialize_Renamed()

		mCryptoAPI = New Albezo.CommonServices.Crypto()

	End Sub
	Public Sub New()
		MyBase.New()
		Class_Initialize_Renamed()
	End Sub
	
	Private Sub Class_Terminate_Renamed()

		mCryptoAPI = Nothing

	End Sub
	
	'**********************************************************
End Class
