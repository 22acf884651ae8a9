' Shared helpers for the web service layer. They turn ADODB recordsets into DataSets, build XML
' elements, map null or empty values to typed values and read streams into byte arrays. They also
' handle shared-secret logins, where a 72-character username holds two GUIDs. VerifySharedSecret
' checks both sessions, then compares the password with GenerateSignature's HMAC-SHA256 over those
' GUIDs, keyed by the APISharedSecret app setting. GetLoginId and GetEmail map such usernames back
' to stored descriptions.
Imports albezo
Imports System.Xml
Imports System.Security.Cryptography
Imports System.Text
Imports System.Net.Security

Public Class Utility

    ''' <summary>
    ''' Shared, so one flag serves every caller in the process; it starts as False.
    ''' </summary>
    Private Shared _sharedSecret As Boolean = False

    Public Shared Property UsingSharedSecret As Boolean
        Get
            Return _sharedSecret
        End Get
        Set(value As Boolean)
            _sharedSecret = value
        End Set
    End Property

    ''' <summary>
    ''' Each field becomes an untyped column and each row from the current position to EOF becomes a
    ''' DataRow, so the recordset is left at EOF. An empty table name returns a DataSet with no
    ''' tables; a Nothing recordset gives one empty table.
    ''' </summary>
    Public Shared Function Recordset2DataSet(ByVal oRst As ADODB.RecordsetClass, Optional ByVal sTableName As String = "NewTable") As DataSet
        Dim ds As New DataSet
        Dim dt As DataTable
        Dim dc As DataColumn
        Dim dr As DataRow
        Dim i As Integer

        If Len(sTableName) <= 0 Then Return ds

        dt = New DataTable(sTableName)
        If Not (oRst Is Nothing) Then
            For i = 0 To (oRst.Fields.Count - 1)
                dc = New DataColumn(oRst.Fields(i).Name)
                dt.Columns.Add(dc)
            Next
            Do Until (oRst.EOF)
                dr = dt.NewRow
                For i = 0 To (oRst.Fields.Count - 1)
                    dr(i) = oRst.Fields(i).Value
                Next
                dt.Rows.Add(dr)
                oRst.MoveNext()
            Loop
        End If

        ds.Tables.Add(dt)
        Recordset2DataSet = ds
    End Function

    Public Shared Function XMLCreateNewNode(ByRef oXML As XmlDocument, ByVal sNewNodeName As String, Optional ByVal sNewNodeValue As String = "") As XmlElement
        Dim oNode As XmlElement
        oNode = oXML.CreateElement(sNewNodeName)
        oNode.InnerText = sNewNodeValue
        Return oNode
    End Function

    ''' <summary>
    ''' Nothing, DBNull or an empty string return Nothing, or DBNull.Value when iRetType is 1. Other
    ''' values are converted by sDataType, case-insensitively. Example: ("5", "integer") gives 5;
    ''' ("", "INTEGER", 1) gives DBNull.Value.
    ''' </summary>
    Public Shared Function Empty2Nothing(ByVal vObj As Object, Optional ByVal sDataType As String = "", Optional ByVal iRetType As Integer = 0) As [Object]
        Select Case iRetType
            Case 1
                Empty2Nothing = System.DBNull.Value
            Case Else
                Empty2Nothing = Nothing
        End Select

        If (Not IsNothing(vObj)) AndAlso (Not IsDBNull(vObj)) AndAlso (CStr(vObj) <> "") Then
            Select Case UCase(sDataType)
                Case "BOOLEAN"
                    Empty2Nothing = CBool(vObj)
                Case "DATE"
                    ' A value that is not a date, or is not after Date.MinValue, keeps the null
                    ' default set above.
                    If IsDate(vObj) AndAlso vObj > Date.MinValue Then
                        Empty2Nothing = CDate(vObj)
                    End If
                Case "DOUBLE"
                    Empty2Nothing = CDbl(vObj)
                Case "DECIMAL"
                    Empty2Nothing = CDec(vObj)
                Case "INTEGER"
                    Empty2Nothing = CInt(vObj)
                ' Unknown or empty type names return the input unchanged.
                Case Else
                    If Len(CStr(vObj)) > 0 Then
                        Empty2Nothing = vObj
                    Else
                        Empty2Nothing = ""
                    End If
            End Select
        End If
    End Function

    ''' <summary>
    ''' Nothing and DBNull become an empty string; any other value is returned as is.
    ''' </summary>
    Public Shared Function Null2Empty(ByVal vInput As Object) As Object
        Null2Empty = ""
        If (Not IsNothing(vInput)) AndAlso (Not IsDBNull(vInput)) Then Null2Empty = vInput
    End Function

    ''' <summary>
    ''' Reads until Read returns 0 and replaces output with every byte collected. Input is neither
    ''' rewound nor closed.
    ''' </summary>
    Public Shared Sub CopyStream(ByRef input As System.IO.Stream, ByRef output() As Byte)
        Dim chunk(4096) As Byte

        Using ms As New System.IO.MemoryStream
            Dim iBytesRead As Integer = input.Read(chunk, 0, chunk.Length)
            Do While (iBytesRead > 0)
                ms.Write(chunk, 0, iBytesRead)
                iBytesRead = input.Read(chunk, 0, chunk.Length)
            Loop

            output = ms.ToArray
        End Using
    End Sub

    ''' <summary>
    ''' Only 72-character usernames are checked, split into two 36-character GUIDs. The first must
    ''' pass ValidateSession as "W" or else "P", with the second as "R". Wrong length or unparsable
    ''' GUIDs return False without setting an error. A session or signature failure sets -2001 on
    ''' mEx.
    ''' </summary>
    Public Shared Function VerifySharedSecret(mEx As CysaLia.ApiException, userName As String, password As String) As Boolean
        Dim verified As Boolean = False
        If userName.Length = 72 Then
            Dim wsSessionId As Guid
            Dim apiSessionId As Guid
            If Guid.TryParse(userName.Substring(0, 36), wsSessionId) AndAlso Guid.TryParse(userName.Substring(36, 36), apiSessionId) Then

                Dim session = New CommonServices.Session()
                If session.ValidateSession("W", wsSessionId.ToString(), "R", apiSessionId.ToString()) OrElse
                   session.ValidateSession("P", wsSessionId.ToString(), "R", apiSessionId.ToString()) Then

                    ' Format "D" gives the 36-character hyphenated form and ToUpper removes case
                    ' differences, so the signed text matches whatever case the username used.
                    Dim sign = GenerateSignature(New String() {wsSessionId.ToString("D").ToUpper(), apiSessionId.ToString("D").ToUpper()})
                    ' Exact, case-sensitive comparison against the Base64 signature.
                    If sign.Equals(password) Then
                        verified = True
                    Else
                        mEx.SetError(-2001, "Validation of shared secret failed")
                    End If
                Else
                    mEx.SetError(-2001, "Session validation has failed")
                End If


            End If
        End If
        Return verified
    End Function


    ''' <summary>
    ''' If the user logged in with a shared secret/session id then look up the
    ''' session username and return that
    ''' </summary>
    ''' <param name="username"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetLoginId(username As String) As String
        Dim newUsername = username
        Dim sessionId As Guid
        ' Only the first GUID is parsed; any other username comes back unchanged.
        If username.Length = 72 AndAlso Guid.TryParse(username.Substring(0, 36), sessionId) Then

            newUsername = CommonServices.Shared.CommandObjects.GetDescriptionCommand.GetLoginId(sessionId).Description
        End If

        Return newUsername
    End Function
    ''' <summary>
    ''' Same detection as GetLoginId, but returns the session's email description.
    ''' </summary>
    Public Shared Function GetEmail(username As String) As String
        Dim newUsername = username
        Dim sessionId As Guid
        If username.Length = 72 AndAlso Guid.TryParse(username.Substring(0, 36), sessionId) Then

            newUsername = CommonServices.Shared.CommandObjects.GetDescriptionCommand.GetEmail(sessionId).Description
        End If

        Return newUsername
    End Function

    ''' <summary>
    ''' Generate a HMAC SHA256 signature for the specified string array
    ''' </summary>
    ''' <param name="message">Message to generate a signature for</param>
    ''' <returns>HMAC SHA256 signature as a string</returns>
    Public Shared Function GenerateSignature(ByVal message As String()) As String
        ' The HMAC key is the UTF-8 bytes of the APISharedSecret app setting.
        Dim secret = Encoding.UTF8.GetBytes(System.Configuration.ConfigurationManager.AppSettings("APISharedSecret"))
        Using encryptor As New HMACSHA256(secret)
            ' Null or whitespace entries are dropped and the rest joined with no separator, so
            ' {"A","B"} and {"AB"} give the same signature. The hash is returned in Base64.
            Return Convert.ToBase64String(encryptor.ComputeHash(Encoding.UTF8.GetBytes(String.Join(String.Empty, message.Where(Function(x) Not String.IsNullOrWhiteSpace(x))))))
        End Using
    End Function

End Class
