    ''' <summary>
    ''' Public so that the parts using Crypto can hold it through this interface, and
    ''' ComVisible(False) keeps it out of the COM type library. Decrypt is documented as reversing
    ''' Encrypt.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Interface ICPSecurity

#Region "Common Security Functions"

        ''' <summary>
        ''' Decrypts string passed.
        ''' </summary>
        ''' <param name="sData">TEXT to be Decrypted.</param>
        ''' <returns>
        ''' Decrypted string of data
        ''' </returns>
        ''' <remarks></remarks>
        Function Decrypt(ByVal sData As String) As String

        ''' <summary>
        ''' Encrypts the data passed.
        ''' </summary>
        ''' <param name="sData">TEXT to be Encrypted.</param>
        ''' <returns>
        ''' Encrypted string of data
        ''' </returns>
        ''' <remarks></remarks>
        Function Encrypt(ByVal sData As String) As String

        ''' <summary>
        ''' Basically a macro 
        ''' </summary>
        ''' <param name="sKey">Password to create SHA Key.</param>
        ''' <remarks></remarks>
        Sub GenerateKey(ByVal sKey As String)

        ''' <summary>
        ''' Generate a Signature Given Normal TEXT
        ''' </summary>
        ''' <param name="sString2Hash">String To be SHA hashed</param>
        ''' <returns>
        ''' Signature String
        ''' </returns>
        ''' <remarks></remarks>
        Function GenerateSignature(ByVal sString2Hash As String) As String

#End Region

    End Interface
