Imports System
Imports System.IO
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Collections.Generic
Imports System.Collections.Concurrent



''' <summary>
''' Class to encapsulate all encryption functions through Windows CryptoAPI. To enable
''' FIPS encryption, implement Rijndael 256-bit encryption, the .Net Crypto wrapper for 
''' AES. Please consult MSDN for more details when altering KeyGen. 
''' </summary>
''' <remarks>DO NOT FORGET TO CALL Dispose() AFTER USE</remarks>
    <ComVisible(False)> _
    Public Class Crypto
        Implements IDisposable
        Implements ICPSecurity

        Private CryptoProv As SymmetricAlgorithm

        Private Shared _decryptedStrings As ConcurrentDictionary(Of String, String) = _
    New ConcurrentDictionary(Of String, String)
        Private Shared _hashedStrings As ConcurrentDictionary(Of String, String) = _
    New ConcurrentDictionary(Of String, String)

#Region "Constructor"
        ''' <summary>
        ''' Instance the Cryptographic Service Provider. In FIPS mode, change the class instanced
        ''' if necessary.
        ''' </summary>
        ''' <remarks>The crypto class returned by this component must be disposed. DO NOT FORGET 
        ''' to call Dispose() after this class has been used.</remarks>
        Public Sub New()
            CryptoProv = New RijndaelManaged()
        End Sub
#End Region

#Region "Implementation"

        ''' <summary>
        ''' Decrypt a string of data using previously generated key and IV
        ''' </summary>
        ''' <param name="sData">String for decryption</param>
        ''' <returns>Plain-Text string</returns>
        ''' <exception cref="Cryptography.CryptographicException">Thrown if an error occurs during decryption</exception>
        ''' <exception cref="System.FormatException">Thrown if data conversion fails</exception>
        ''' <exception cref="System.ArgumentException">Thrown if null argument is passed in</exception>
        ''' <remarks>Decryption uses the Cipher-Block chaining mode</remarks>
        Public Function Decrypt(ByVal sData As String) As String Implements ICPSecurity.Decrypt
            'The cache is keyed by the current key as well, so a value never decrypts under another key.
            Return _decryptedStrings.GetOrAdd(Convert.ToBase64String(CryptoProv.Key) & "|" & sData, _
                                        Function(cacheKey As String) As String
                                            Dim key As String = sData
                                            Dim sPlainText As String = String.Empty
                                            Try
                                                'Using Statements are just try { .. } finally { Dispose(); } wrappers.
                                                'Whenever you use variables that have unmanaged resources, use a 
                                                'Using statement. Why not just use try/finalize? This way you can
                                                'fine tune the scoping of the objects and more easily manage the 
                                                'order of dispose without deeply nested Try/Finally statements.
                                                Dim arrCrypto As Byte() = Nothing
                                                Using Decryptor As ICryptoTransform = CryptoProv.CreateDecryptor()
                                                    arrCrypto = Convert.FromBase64String(key)
                                                    Using ms As New MemoryStream(arrCrypto, 0, arrCrypto.Length)
                                                        arrCrypto = Nothing
                                                        Using cs As New CryptoStream(ms, Decryptor, CryptoStreamMode.Read)
                                                            Using sr As New StreamReader(cs)
                                                                sPlainText = sr.ReadToEnd()
                                                            End Using
                                                        End Using
                                                    End Using
                                                End Using
                                            Catch ex As ArgumentException When key Is Nothing
                                                'sData cannot be null
                                                Throw New System.ArgumentNullException("Argument cannot be null")
                                            Catch ex As System.FormatException
                                                Throw New System.FormatException("Error converting data", ex)
                                            Catch ex As CryptographicUnexpectedOperationException
                                                Throw New CryptographicUnexpectedOperationException("Unexpected Cryptographic error. Consult provider", ex)
                                            Catch ex As CryptographicException
                                                Throw New CryptographicException("Decryption failed. Ensure both key data and casing is correct", ex)
                                            End Try
                                            Return sPlainText
                                        End Function)
        End Function

        ''' <summary>
        ''' Calls Clear() on the underlying cryptography service provider and then discards
        ''' the reference.
        ''' </summary>
        Public Sub Dispose() Implements System.IDisposable.Dispose
            CryptoProv.Clear()
            CryptoProv = Nothing
        End Sub

        ''' <summary>
        ''' Encrypt a string of data using previously generated key and IV
        ''' </summary>
        ''' <param name="sData">String for encryption</param>
        ''' <returns>Encrypted string</returns>
        ''' <remarks>Wraps a memory stream inside a Crypto stream. Flush the final blocks
        ''' of the algorithm before closing or the encryption will fail</remarks>
        Public Function Encrypt(ByVal sData As String) As String Implements ICPSecurity.Encrypt
            
            Dim btBuffer As Byte()
            Dim iNumBytes As Integer
            Dim sEncrypted As String = String.Empty

            Try
                Using Encryptor As ICryptoTransform = CryptoProv.CreateEncryptor()
                    Using ms As New MemoryStream()
                        Using cs As New CryptoStream(ms, Encryptor, CryptoStreamMode.Write)
                            'Get the bytes of the limited alphabet
                            btBuffer = Encoding.UTF8.GetBytes(sData)
                            cs.Write(btBuffer, 0, btBuffer.Length)
                            'Flush the ends otherwise we may lose plaintext in the blocks
                            cs.FlushFinalBlock()
                            Dim arrCrypto As Byte() = ms.GetBuffer()
                            'Num bytes excludes the trailing empty bytes from allocation
                            iNumBytes = CInt(ms.Length)
                            sEncrypted = Convert.ToBase64String(arrCrypto, 0, iNumBytes)
                        End Using
                    End Using
                End Using
            Catch ex As ArgumentException When sData Is Nothing
                'sData cannot be null
                Throw New System.ArgumentNullException("Argument cannot be null")
            Catch ex As FormatException
                Throw New System.FormatException("Error converting data")
            Catch ex As CryptographicUnexpectedOperationException
                Throw New CryptographicUnexpectedOperationException("Unexpected Cryptographic error. Consult provider", ex)
            Catch ex As CryptographicException
                Throw New CryptographicException("Encryption failed. Ensure both key data and casing is correct", ex)
            End Try

            Return sEncrypted

        End Function

        ''' <summary>
        ''' Generates a key for Rhijndael algorithmn
        ''' </summary>
        ''' <param name="sKey">String containing unique data (SIN,Unique Email, etc)</param>
        ''' <remarks>This code may need to be modified in the future, Please consult msdn for the
        ''' appropriate pratices to use with the different algorithms. Rhijndael only takes into account
        ''' Key and BlockSize for data encryption and transformation.</remarks>
        Public Sub GenerateKey(ByVal sKey As String) Implements ICPSecurity.GenerateKey

            Try

                Dim Key As Byte()
                Dim IV As Byte()

                Dim KeyGenKey As KeySizes = CryptoProv.LegalKeySizes(0)
                Dim KeyGenBlock As KeySizes = CryptoProv.LegalBlockSizes(0)

                Dim hashedKey As String
                hashedKey = GenerateSignature(sKey)

                Key = GetLegalSize(KeyGenKey, hashedKey)
                IV = GetLegalSize(KeyGenBlock, hashedKey)

                CryptoProv.BlockSize = CryptoProv.Key.Length * 8
                CryptoProv.Key = Key
                CryptoProv.IV = IV

            Catch ex As ArgumentException When sKey Is Nothing OrElse sKey.Length = 0
                'sData cannot be null
                Throw New System.ArgumentNullException("Argument cannot be null")
            Catch ex As FormatException
                Throw New System.FormatException("Error converting data", ex)
            Catch ex As CryptographicUnexpectedOperationException
                Throw New CryptographicUnexpectedOperationException("Unexpected cryptographic error. Consult provider", ex)
            Catch ex As CryptographicException
                Throw New CryptographicException("KeyGen failed.", ex)
            End Try

        End Sub

        ''' <summary>
        ''' Uses the MD5 library class to generate a hash for input data
        ''' </summary>
        ''' <param name="sString2Hash">String to hash</param>
        ''' <returns>ANSI HexString</returns>
        Public Function GenerateSignature(ByVal sString2Hash As String) As String Implements ICPSecurity.GenerateSignature
            Return _hashedStrings.GetOrAdd(sString2Hash, _
                                            Function(key As String) As String
                                                Dim sUnencoded As String = String.Empty
                                                Try
                                                    Dim MD5Prov As New MD5CryptoServiceProvider()
                                                    Dim arrByteString As Byte() = Encoding.UTF8.GetBytes(key)
                                                    ' Compute the hash of the newly encoded byte array
                                                    sUnencoded = BitConverter.ToString(MD5Prov.ComputeHash(arrByteString))
                                                    'Hex Numbers have a invariant format of AA-BB-CC, get rid of them.
                                                    sUnencoded = sUnencoded.Replace("-", Nothing)
                                                    'Then discard this class, it no longer serves a purpose
                                                    MD5Prov.Clear()
                                                Catch ex As ArgumentException When key Is Nothing
                                                    'sData cannot be null
                                                    Throw New System.ArgumentNullException("Argument cannot be null")
                                                Catch ex As FormatException
                                                    Throw New System.FormatException("Error converting data", ex)
                                                Catch ex As CryptographicUnexpectedOperationException
                                                    Throw New CryptographicUnexpectedOperationException("Unexpected Cryptographic error. Consult provider", ex)
                                                Catch ex As CryptographicException
                                                    Throw New CryptographicException("Decryption failed. Ensure both key data and casing is correct", ex)
                                                End Try
                                                Return sUnencoded
                                            End Function)
        End Function

        ''' <summary>
        ''' Takes a string and adjusts the pad to the appropriate size. This method has a side
        ''' effect of changing the final encoded string in relation to algorithm Max/Min sizes.
        ''' </summary>
        ''' <param name="CryptoKeyRules">Input Max/Min/SkipSizes and Block length based on algorithm chosen.</param>
        ''' <param name="Key">Key to enforce into legal size</param>
        ''' <returns>Byte Array of Legal Key Sizes. Note that these arrays should not be modified</returns>
        Private Function GetLegalSize(ByVal CryptoKeyRules As KeySizes, ByVal Key As String) As Byte()
            Dim Pad As String

            If CryptoKeyRules IsNot Nothing Then

                Dim iKeyLen As Integer = CryptoKeyRules.MinSize
                Dim iMaxLen As Integer = CryptoKeyRules.MaxSize
                Dim iSkipLen As Integer = CryptoKeyRules.SkipSize

                Dim iPadLen As Integer = Key.Length * 8
                Dim iPadLenOld As Integer = iPadLen

                If iPadLen < iKeyLen Then
                    iPadLen = iKeyLen
                    Pad = Key.PadRight(CInt(iKeyLen / 8), " "c)
                ElseIf iPadLen > iMaxLen Then
                    iPadLen = iMaxLen
                    Pad = Key.Remove(CInt(iPadLen / 8), CInt((iPadLenOld - iPadLen) / 8))
                Else
                    Pad = Key
                End If

            Else
                Pad = Key
            End If

            GetLegalSize = Encoding.UTF8.GetBytes(Pad)

        End Function
#End Region

    End Class
