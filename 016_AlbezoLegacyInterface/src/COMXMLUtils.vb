' Runs stored procedures through ADO that stream their result as text, wraps that text in one
' <root> element and can pass it through a compiled XSL transform before returning it. Connection
' strings arrive encrypted and are decrypted through COMUtils before use. MainExecuteSPString can
' instead borrow a TransactionHelper's open connection, and then leaves it open. Compiled
' stylesheets come from one module-level XslCache, keyed by path and guarded by a lock. Smaller
' helpers load and save XmlDocument objects, read a node by XPath, strip angle brackets from text
' nodes and encode text as UTF-8 byte values.
Imports System.Xml
Imports System.Xml.Xsl
Imports ADODB
Imports Albezo

Module COMXMLUtils
    Private Declare Sub OutputDebugString Lib "kernel32" Alias "OutputDebugStringA" (ByVal lpOutputString As String)

    ''' <summary>
    ''' Both MainExecute functions look up stylesheets here, so a path that loaded once is reused on
    ''' later calls.
    ''' </summary>
    Private oXslCache As New XslCache()

    ''' <summary>
    ''' Shifts right without sign extension. The sign bit and bit 0 are masked off before the
    ''' integer division by 2^Shift. If the sign bit was set, it comes back as bit 31-Shift by
    ''' dividing &amp;H40000000 by 2^(Shift-1). For 937 with Shift 6 the result is 936 \ 64 = 14,
    ''' the same as 937 &gt;&gt; 6.
    ''' </summary>
    Private Function RShiftLong(ByVal Value As Int32, ByVal Shift As Short) As Int32
        Dim dHighBit As Int32

        If (Value And &H80000000) Then
            dHighBit = &H40000000
        End If
        RShiftLong = (Value And &H7FFFFFFE) \ 2 ^ Shift

        RShiftLong = RShiftLong Or (dHighBit \ 2 ^
        (Shift - 1))
    End Function

    ''' <summary>
    ''' Encodes each UTF-16 code unit of strIn on its own as one to three byte values, each passed
    ''' through Chr. Any run-time error jumps to L0 and returns strIn unchanged.
    ''' </summary>
    Private Function ConvertUCS2ToUTF8(ByVal strIn As String) As String
        Dim strOut As String = ""
        Dim i As Short
        Dim c As Integer

        On Error GoTo L0

        If Len(strIn) > 0 Then

            For i = 1 To Len(strIn)
                ''// For each letter in strIn
                c = AscW(Mid(strIn, i, 1))
                ''// Check ANSI value
                If c < 0 Then
                    ''// Fix problem with negative separated letters
                    c = c + 65536
                End If
                If c < &H80 Then
                    ''// Simple one byte solution
                    strOut = strOut & Chr(c)
                ElseIf c < &H800 Then
                    ' Example: é is 233. Here &HC0 Or 3 gives &HC3, and &H80 Or (233 And &H3F)
                    ' gives &HA9.
                    strOut = strOut & Chr(&HC0 Or (RShiftLong(c, 6) And &H1F))
                    strOut = strOut & Chr(&H80 Or (c And &H3F))
                ElseIf c < &H10000 Then
                    ' After the negative fix c is at most 65535, so this branch takes every
                    ' remaining value. Surrogate halves therefore become three bytes each.
                    strOut = strOut & Chr(&HE0 Or (RShiftLong(c, 12) And &HF))
                    strOut = strOut & Chr(&H80 Or (RShiftLong(c, 6) And &H3F))
                    strOut = strOut & Chr(&H80 Or (c And &H3F))
                End If
            Next
        End If
        ConvertUCS2ToUTF8 = strOut
        Exit Function
L0:
        Return strIn
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   This (global) public function executes a stored procedure
    ''' </summary>
    ''' <param name="oDBConnection">Active Database Connection - when creating string values you must CommonCode.CCstrSQL() them,
    ''' dates should be passed as CDtm( <date> ) and numbers passed as simple as possible,
    ''' for example 1, 10000, 12334.45 but !NOT! as CInt(), CDec() etc
    ''' This is to "tell" the routine that the value is an out value</param>
    ''' <param name="sConnection">Database Connection String</param>
    ''' <param name="bMTS">Boolean to indicate in transaction</param>
    ''' <param name="sStoredProcedure">Name or Stored procedure</param>
    ''' <param name="sXSLFile">Name of the XLS file</param>
    ''' <param name="avParam">optional array of parameters example:
    ''' var = new Array()
    ''' avParam[0] = new Array("@intProjId", 2, 1, 100, CDec(intProjId))   
    ''' avParam[1] = new Array("@strProjName", 200, 1, 100, CCstrSQL(strProjName)  
    ''' avParam[2] = new Array("@iTest", 3, 1, 100, 1)
    ''' </param>
    ''' -----------------------------------------------------------------------------
    Public Function MainExecuteSPString(ByVal oDBConnection As Object, ByVal sConnection As String, ByVal bMTS As Boolean, ByVal sStoredProcedure As String, ByVal sXSLFile As String, ByVal ParamArray avParam() As Object) As String
        ' The Catch block does not rethrow, so the caller gets sResult, which stays empty if the
        ' failure comes before the result is built.
        Dim sResult As String = String.Empty
        Dim oConnection As ADODB.Connection = Nothing
        Dim bInTransaction As Boolean = False

        Try
            Dim oCommand As ADODB.Command
            Dim iIndex As Short
            Dim avParams() As Object = New Object() {}
            Dim oStream As ADODB.Stream
            Dim sbXml As System.Text.StringBuilder = Nothing

            If Len(sStoredProcedure) = 0 Then
                Return String.Empty
            End If

            oCommand = New ADODB.Command
            Dim vValue As Object
            With oCommand
                Dim oTransaction As TransactionHelper
                ' A TransactionHelper lends its open connection and sets bInTransaction so it is
                ' not closed. A null or empty oDBConnection falls back to sConnection. Any other
                ' value is itself an encrypted connection string. In the transaction case
                ' oConnection stays Nothing, so the Catch block cannot close that connection
                ' either.
                If Not TypeOf oDBConnection Is TransactionHelper Then
                    If oDBConnection Is Nothing OrElse oDBConnection = String.Empty Then
                        COMUtils.GetDatabaseType(sConnection)
                        oConnection = CreateConnection(COMUtils.DecryptString(sConnection))
                        .ActiveConnection = oConnection
                    Else
                        COMUtils.GetDatabaseType(oDBConnection)
                        oConnection = CreateConnection(COMUtils.DecryptString(oDBConnection))
                        .ActiveConnection = oConnection
                    End If
                Else
                    bInTransaction = True
                    oTransaction = DirectCast(oDBConnection, TransactionHelper)
                    COMUtils.msDatabaseType = oTransaction.DatabaseType
                    .ActiveConnection = oTransaction.Connection
                End If
                ' The cursor location is set on the connection itself, so a borrowed transaction
                ' connection keeps it after this call.
                .CommandTimeout = .ActiveConnection.CommandTimeout
                .ActiveConnection.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                .CommandType = ADODB.CommandTypeEnum.adCmdStoredProc
                .CommandText = sStoredProcedure

                ' Callers pass one array of parameter arrays as the single ParamArray item. Each
                ' inner array holds name, ADO type, direction, size and value, in that order.
                If UBound(avParam, 1) > -1 Then
                    avParams = CType(avParam(0), Object())
                    If UBound(avParams, 1) > -1 Then
                        For iIndex = LBound(avParams, 1) To UBound(avParams, 1)
                            vValue = avParams(iIndex)(4)
                            ' A positive size is used as given. A zero or negative size becomes 1
                            ' for type codes 200 and up and 0 otherwise. A null size always
                            ' becomes 0. So ("@strProjName", 200, 1, 0, "abc") gets size 1.
                            If Not IsNothing(avParams(iIndex)(3)) And Not IsDBNull(avParams(iIndex)(3)) Then
                                If CShort(avParams(iIndex)(3)) > 0 Then
                                    .Parameters.Append(.CreateParameter(CStr(avParams(iIndex)(0)), CInt(avParams(iIndex)(1)), CInt(avParams(iIndex)(2)), CInt(avParams(iIndex)(3)), vValue))
                                ElseIf avParams(iIndex)(1) >= 200 Then
                                    .Parameters.Append(.CreateParameter(CStr(avParams(iIndex)(0)), CInt(avParams(iIndex)(1)), CInt(avParams(iIndex)(2)), 1, vValue))
                                Else
                                    .Parameters.Append(.CreateParameter(CStr(avParams(iIndex)(0)), CInt(avParams(iIndex)(1)), CInt(avParams(iIndex)(2)), 0, vValue))
                                End If
                            Else
                                .Parameters.Append(.CreateParameter(CStr(avParams(iIndex)(0)), CInt(avParams(iIndex)(1)), CInt(avParams(iIndex)(2)), 0, vValue))
                            End If
                        Next
                    End If
                End If

                ' With adExecuteStream, ADO writes the result into the stream set as Output Stream
                ' instead of returning a recordset.
                oStream = New ADODB.Stream
                oStream.Open()
                .Properties("Output Stream").Value = oStream
                .Execute(, , ADODB.ExecuteOptionEnum.adExecuteStream)

                If Not oStream.EOS Then
                    sbXml = New System.Text.StringBuilder(oStream.ReadText())
                Else
                    sbXml = New System.Text.StringBuilder("")
                End If
                oStream.Close()
                ' ReleaseComObject is called until the count reaches zero, so the COM object is
                ' freed now rather than at garbage collection.
                Do
                Loop While System.Runtime.InteropServices.Marshal.IsComObject(oStream) AndAlso System.Runtime.InteropServices.Marshal.ReleaseComObject(oStream) > 0
                oStream = Nothing

                Do While .Parameters.Count > 0
                    .Parameters.Delete(0)
                Loop

                ' Gives the output a single root: "<a/><b/>" becomes "<root><a/><b/></root>". Text
                ' already containing "<root>" anywhere is left as is.
                If InStr(sbXml.ToString(), "<root>") <= 0 Then
                    sbXml.Insert(0, "<root>")
                    sbXml.Append("</root>")
                End If

                If sXSLFile.Length = 0 Then
                    sResult = sbXml.ToString()
                Else
                    Dim oXsl As XslCompiledTransform = Nothing
                    Dim oSettings As New XmlWriterSettings()
                    oXsl = oXslCache.GetItem(sXSLFile)
                    oSettings.OmitXmlDeclaration = True
                    If oXsl IsNot Nothing Then
                        Dim sbOutput As New System.Text.StringBuilder()
                        Using oWriter As XmlWriter = XmlWriter.Create(sbOutput, oSettings)
                            oXsl.Transform(XmlReader.Create(New System.IO.StringReader(sbXml.ToString())), oWriter)
                        End Using
                        sResult = sbOutput.ToString()
                    End If
                End If
            End With

            oCommand.ActiveConnection = Nothing
            If Not bInTransaction Then
                CloseConnection(oConnection)
            End If
            Do
            Loop While System.Runtime.InteropServices.Marshal.IsComObject(oCommand) AndAlso System.Runtime.InteropServices.Marshal.ReleaseComObject(oCommand) > 0
            oCommand = Nothing
            oStream = Nothing
        Catch ex As Exception
            ' Errors are reported through COMUtils.RaiseErrorToEventLog instead of reaching the
            ' caller.
            CloseConnection(oConnection)
            If Err.Number <> 0 Then
                COMUtils.RaiseErrorToEventLog(True)
            End If
        End Try

        Return sResult
    End Function

    ''' <summary>
    ''' Returns 0 when the result is written to sXmlDom, 1 when the procedure returns nothing
    ''' (sXmlDom becomes "&lt;root/&gt;"), 2 when there is no procedure name, -1 when sXmlDom is
    ''' empty and 10 when output exceeds checksize. It returns 9 after a run-time error, with
    ''' sXmlDom set to an errdes element, or when no transform is obtained.
    ''' </summary>
    Public Function MainExecuteSPXML(ByRef oDBConnection As Object, ByVal sConnection As String, ByVal sSPName As String, ByVal sXSLFile As String, ByRef sXmlDom As String) As Integer
        Dim vConnection As Object
        Dim oCommand As ADODB.Command = Nothing
        Dim oStream As ADODB.Stream = Nothing
        Dim sbXml As System.Text.StringBuilder = Nothing
        Dim bHasXml As Boolean = False
        Dim bHasId As Boolean = False
        Dim sId As String = String.Empty
        Dim iParamCount As Short = 0
        Dim sCheckSize As String
        Dim sTimeout As String = "0"
        Dim iCheckSize As Integer = 0

        On Error GoTo L0

        MainExecuteSPXML = 9

        If sSPName.Length = 0 Then
            Return 2
        End If

        If sXmlDom.Length = 0 Then
            Return -1
        End If

        ' Scans the input once. The last <param> with a non-empty id supplies the Id GUID. Any
        ' non-empty content under a <param> sends the whole input as xmlInput. <timeout> gives
        ' seconds. <checksize> gives the largest output allowed, and empty or 0 means no limit.
        Using oReader As XmlReader = XmlReader.Create(New System.IO.StringReader(sXmlDom))
            While oReader.Read()
                If oReader.MoveToContent() = XmlNodeType.Element And oReader.Name = "param" Then
                    If oReader.GetAttribute("id") <> String.Empty Then
                        sId = oReader.GetAttribute("id")
                        bHasId = True
                    End If
                    Using oSubReader As XmlReader = oReader.ReadSubtree()
                        While oSubReader.Read()
                            If oSubReader.ReadInnerXml() <> String.Empty Then
                                bHasXml = True
                            End If
                        End While
                    End Using
                End If
                If oReader.MoveToContent() = XmlNodeType.Element And oReader.Name = "timeout" Then
                    sTimeout = oReader.ReadString()
                End If
                If oReader.MoveToContent() = XmlNodeType.Element And oReader.Name = "checksize" Then
                    sCheckSize = oReader.ReadString()
                    If sCheckSize <> "" And sCheckSize <> "0" Then
                        iCheckSize = CInt(sCheckSize)
                    Else
                        iCheckSize = 0
                    End If
                End If
            End While
        End Using

        ' A null or empty oDBConnection falls back to sConnection; either value is an encrypted
        ' connection string.
        If oDBConnection = Nothing Then
            COMUtils.GetDatabaseType(sConnection)
            vConnection = COMUtils.DecryptString(sConnection)
        Else
            COMUtils.GetDatabaseType(oDBConnection)
            vConnection = COMUtils.DecryptString(oDBConnection)
        End If

        oCommand = New ADODB.Command
        With oCommand
            ' Giving ADO a connection string makes the command open its own connection.
            .let_ActiveConnection(vConnection)
            .CommandType = ADODB.CommandTypeEnum.adCmdStoredProc
            .CommandTimeout = .ActiveConnection.CommandTimeout
            ' The requested timeout can only raise the connection's timeout: with 30 there, a
            ' timeout of 120 gives 120, while 10 keeps 30.
            If sTimeout.Length > 0 AndAlso CDbl(sTimeout) > .ActiveConnection.CommandTimeout Then
                .CommandTimeout = CInt(sTimeout)
            End If
            .CommandText = sSPName

            ' Id comes before xmlInput, and each is sent only when found in the input. xmlInput is
            ' sized by the input's character count.
            If bHasId Then
                .Parameters.Append(.CreateParameter("Id", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sId))
                iParamCount = 1
            End If
            If bHasXml Then
                .Parameters.Append(.CreateParameter("xmlInput", ADODB.DataTypeEnum.adLongVarWChar, ADODB.ParameterDirectionEnum.adParamInput, sXmlDom.Length, sXmlDom))
                iParamCount = iParamCount + 1
            End If

            oStream = New ADODB.Stream
            oStream.Type = ADODB.StreamTypeEnum.adTypeText
            oStream.Open()
            .Properties("Output Stream").Value = oStream
            .Execute(, , ADODB.ExecuteOptionEnum.adExecuteStream)

            If Not oStream.EOS Then
                ' With checksize 5000 and a stream Size of 8000 bytes, the function returns 10
                ' without reading, and sXmlDom keeps the input.
                If oStream.Size > iCheckSize And iCheckSize > 0 Then
                    Return 10
                End If
                sbXml = New System.Text.StringBuilder(oStream.ReadText())
            Else
                sbXml = New System.Text.StringBuilder("")
            End If
            oStream.Close()
            oStream = Nothing

            Do While .Parameters.Count > 0
                .Parameters.Delete(0)
            Loop
        End With

        If oCommand IsNot Nothing Then
            oCommand.ActiveConnection = Nothing
        End If
        oCommand = Nothing

        If sbXml.Length > 0 Then
            If InStr(sbXml.ToString(), "<root>") <= 0 Then
                sbXml.Insert(0, "<root>")
                sbXml.Append("</root>")
            End If

            If sXSLFile.Length = 0 Then
                sXmlDom = sbXml.ToString()
                Return 0
            End If

            Dim oXsl As XslCompiledTransform = Nothing
            Dim oSettings As New XmlWriterSettings()
            oXsl = oXslCache.GetItem(sXSLFile)
            oSettings.OmitXmlDeclaration = True
            ' Without a transform, the function leaves with code 9 and sXmlDom unchanged.
            If oXsl Is Nothing Then
                Exit Function
            End If

            Dim sbOutput As New System.Text.StringBuilder()
            Using oWriter As XmlWriter = XmlWriter.Create(sbOutput, oSettings)
                oXsl.Transform(XmlReader.Create(New System.IO.StringReader(sbXml.ToString())), oWriter)
            End Using
            sXmlDom = sbOutput.ToString()
            sbOutput = Nothing
            Return 0
        End If

        sXmlDom = "<root/>"
        If MainExecuteSPXML <> 9 Then
            Exit Function
        End If
        Return 1

L0:
        If Err.Number <> 0 Then
            COMUtils.RaiseErrorToEventLog(True)
            sXmlDom = "<root><errdes>" & Err.Description & "</errdes></root>"
        End If
        If oCommand IsNot Nothing Then
            oCommand.ActiveConnection = Nothing
        End If
    End Function

    ''' <summary>
    ''' Evaluates sPattern from the document element and returns the first match's inner XML, or ""
    ''' when nothing matches.
    ''' </summary>
    Private Function getNodeValue(ByVal xmlDoc As xml.XmlDocument, ByVal sPattern As String) As String
        Dim node As xml.XmlNode

        node = xmlDoc.DocumentElement.SelectSingleNode(sPattern)
        If node Is Nothing Then
            getNodeValue = ""
        Else
            getNodeValue = node.InnerXml
        End If
        node = Nothing
    End Function

    ''' <summary>
    ''' Removes &lt; and &gt; from the text nodes in Nodes and all their descendants, so
    ''' "a&lt;b&gt;c" becomes "abc". Element names and attributes are not touched.
    ''' </summary>
    Public Sub StripXMLNodesBracket(ByRef Nodes As xml.XmlNodeList)
        Dim oNode As xml.XmlNode

        For Each oNode In Nodes
            If oNode.NodeType = xml.XmlNodeType.Text Then
                oNode.Value = Replace(Replace(oNode.Value, "<", ""), ">", "")
            End If
            If oNode.HasChildNodes Then
                StripXMLNodesBracket(oNode.ChildNodes)
            End If
        Next oNode
    End Sub

    ''' <summary>
    ''' Converts an XML DOMDOMDocument into its string representation.
    ''' </summary>
    ''' <param name="aDocument">The XMLDocument to convert.</param>
    ''' <returns>Server XML representation.</returns>
    Friend Function GetXMLFromDocument(ByVal aDocument As XmlDocument) As String

        Using writer As New System.IO.StringWriter()
            aDocument.Save(writer)
            writer.Flush()
            Return writer.ToString()
        End Using

    End Function

    ''' <summary>
    ''' Loads XML into a DOMDOMDocument.
    ''' </summary>
    ''' <param name="aDocument">The output document.</param>
    ''' <param name="input">The XML to be parsed.</param>
    ''' <returns>True if parsed successfully; otherwise false.</returns>
    Friend Function LoadXML(ByVal aDocument As System.Xml.XmlDocument, ByVal input As String) As Boolean

        ' Only XmlException becomes False; other exceptions reach the caller.
        Try
            aDocument.LoadXml(input)
            Return True
        Catch x As XmlException
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Loads XML into a DOMDOMDocument.
    ''' </summary>
    ''' <param name="aDocument">The output document.</param>
    ''' <param name="input">The XML file path.</param>
    ''' <returns>True if parsed successfully; otherwise false.</returns>
    Friend Function LoadXMLFile(ByVal aDocument As System.Xml.XmlDocument, ByVal input As String) As Boolean

        ' Malformed XML gives False, but a missing or unreadable file raises its I/O exception to
        ' the caller.
        Try
            aDocument.Load(input)
            Return True
        Catch x As XmlException
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Loads XSL into DOMDocument.
    ''' </summary>
    ''' <param name="aDocument">The output document.</param>
    ''' <param name="input">The XSL file path.</param>
    ''' <returns>True if parsed successfully; otherwise false.</returns>
    Friend Function LoadXSLFile(ByVal aDocument As XslCompiledTransform, ByVal input As String) As Boolean

        ' Unlike the XML loaders, any exception, including a stylesheet compile error, gives
        ' False.
        Try
            aDocument.Load(input)
            Return True
        Catch x As Exception
            Return False
        End Try

    End Function

    Private Function CreateConnection(ByVal sConnectionStr As String) As ADODB.Connection
        CreateConnection = New Connection

        CreateConnection.Open(sConnectionStr, , , -1)
    End Function

    ''' <summary>
    ''' Closes and fully releases the connection only when it is open. Setting Nothing affects only
    ''' this ByVal copy of the reference.
    ''' </summary>
    Private Sub CloseConnection(ByVal oConnection As ADODB.Connection)
        If Not oConnection Is Nothing Then
            If oConnection.State = ADODB.ObjectStateEnum.adStateOpen Then
                oConnection.Close()
                Do
                Loop While System.Runtime.InteropServices.Marshal.IsComObject(oConnection) AndAlso System.Runtime.InteropServices.Marshal.ReleaseComObject(oConnection) > 0
                oConnection = Nothing
            End If
        End If
    End Sub
End Module


''' <summary>
''' Keys are the exact path strings passed in, so one file reached through two spellings is compiled
''' twice.
''' </summary>
Public Class XslCache
    ''' <summary>
    ''' Shared by all instances, so every XslCache uses this one lock.
    ''' </summary>
    Private Shared sync As New Object()
    Private TransformCache As Dictionary(Of String, XslCompiledTransform)

    Sub New()
        TransformCache = New Dictionary(Of String, System.Xml.Xsl.XslCompiledTransform)
    End Sub

    Public Function GetItem(ByVal sXSLFile As String) As XslCompiledTransform
        Dim RetVal As XslCompiledTransform = Nothing

        Try
            System.Threading.Monitor.Enter(sync)
            ' Loading happens inside the lock, so concurrent first requests compile a file once.
            ' If Load throws, nothing is cached and the exception is rethrown, so a later call
            ' tries again.
            If TransformCache.ContainsKey(sXSLFile) Then
                RetVal = TransformCache.Item(sXSLFile)
            Else
                RetVal = New XslCompiledTransform
                RetVal.Load(sXSLFile)
                TransformCache.Add(sXSLFile, RetVal)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            System.Threading.Monitor.Exit(sync)
        End Try

        Return RetVal

    End Function

End Class
