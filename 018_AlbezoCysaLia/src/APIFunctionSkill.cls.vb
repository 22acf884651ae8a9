' Stores the skills, and optionally the skill competencies, linked to a function in the
' FunctionSkills and FunctionCompetency tables. Save takes an XML string of FunctionSkill
' elements, keeps only the entries for the given function through validateXML, and turns them into
' objects with Xml2Array. It then clears the function's existing rows with deleteAllFunctionSkills
' and inserts each entry again. GetFunctionSkills reads both tables back into an array of the same
' objects, and ToXml writes one object in the element shape that Save reads. Each method clones
' the shared mCPEx into a local error object and records errors there; in Finally it copies them
' back and writes the logs.
Imports System.Xml
Imports Albezo.CommonServices
Imports Albezo.LegacyInterface.Utility

<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> <System.Runtime.InteropServices.Guid("6F22A90A-534C-469c-81B5-1B757CF7203A")> _
Public Class ApiFunctionSkill
    Inherits APIBase

    ''' <summary>
    ''' Holds the same GUID as the COM Guid attribute on the class.
    ''' </summary>
    Friend Const ClassId As String = "6F22A90A-534C-469c-81B5-1B757CF7203A"
    Private msFunctionId As String
    Private msSkillCompetencyId As String
    Private msSkillId As String
    Private msName As String
    Private mdDescription As String
    ''' <summary>
    ''' Runs the parameterised SQL for every database method here; initial creates it, so every
    ''' instance built through New has one.
    ''' </summary>
    Private oUtility As Main

    Public Property FunctionId() As String
        Get
            FunctionId = msFunctionId
        End Get
        Set(ByVal Value As String)
            msFunctionId = Value
        End Set

    End Property

    Public Property SkillCompetencyId() As String
        Get
            SkillCompetencyId = msSkillCompetencyId
        End Get
        Set(ByVal Value As String)
            msSkillCompetencyId = Value
        End Set
    End Property

    Public Property SkillId() As String
        Get
            SkillId = msSkillId
        End Get
        Set(ByVal Value As String)
            msSkillId = Value
        End Set
    End Property

    '**********************************************************************
    'Purpose: re-initialize class properties 
    'Inputs:
    'Returns:
    '**********************************************************************
    Protected Overrides Sub initial()
        ' New calls this. It resets the ids to empty strings rather than Nothing, so a fresh
        ' object can be read with Length, as Save does with SkillCompetencyId.
        msFunctionId = ""
        msSkillCompetencyId = ""
        msSkillId = ""
        msName = ""
        mdDescription = ""
        ' Replaces both the helper and the shared exception object, so calling initial again also
        ' discards any error recorded so far.
        oUtility = New Main
        mCPEx = New ApiException
    End Sub

    '**********************************************************************
    'Purpose: Initialize class properties
    'Inputs:
    'Returns: 
    '**********************************************************************
    Public Sub New()
        Call initial()
    End Sub

    '**********************************************************************
    'Purpose: Save FunctionSkill
    'Inputs:
    'Returns: Success/Error code
    '**********************************************************************
    Public Function Save(ByVal sFunctionId As String, ByVal xmlFunctionSkill As String) As Integer
        '
        Dim sSQL As String
        ' Returns 0 when the function's rows were replaced. It returns -607 for an invalid
        ' function id, -609 when no entry in the XML belongs to the function, and -1 on an
        ' exception. It can also return the nonzero code from deleteAllFunctionSkills. An empty or
        ' blank XML string removes every skill of the function instead of saving any.
        Dim lCount As Short
        Dim oEachFunctionSkill As ApiFunctionSkill
        Dim oFunctionSkill() As ApiFunctionSkill
        Dim sVFunctionSkillXML As String = ""
        Dim oStackFrame As New StackFrame
        Dim oAPIEx As ApiException = mCPEx.Clone
        Try
            mCPEx.SetSource(oStackFrame)
            oStackFrame = Nothing

            ' The id is checked before the database is touched; this path returns without
            ' recording anything in oAPIEx.
            If (Not COMUtility.IsValidId(sFunctionId)) Then
                Save = -607
                Exit Try
            End If

            'validate connection
            If (mCPCon.ValidateConnection <> CPERR_SUCCESS) Then
                oAPIEx.SetError(CPERR_CONNECTION_NOT_VALID, "", True)
            End If

            ' Blank input means no skills. For example "   " trims to length 0, so every
            ' FunctionSkills and FunctionCompetency row for the function is deleted, and the
            ' delete result is returned.
            If (Len(Trim(xmlFunctionSkill)) = 0) Then
                Save = deleteAllFunctionSkills(sFunctionId)
                If (Save <> 0) Then
                    oAPIEx.SetError(Save, "Error removing function skills for function: " & sFunctionId, True)
                End If
                Exit Try
            End If

            ' Only entries whose FunctionId, after COMUtility.FormatGuid, equals sFunctionId are
            ' kept. So sFunctionId must already be in that formatted form, or nothing matches and
            ' the result is -609.
            sVFunctionSkillXML = validateXML(sFunctionId, xmlFunctionSkill)


            If (Len(sVFunctionSkillXML) > 0) Then
                'parse the xml into the function skill object array
                oFunctionSkill = Xml2Array(sVFunctionSkillXML)
            Else
                Save = -609 'There are no valid function skills
                oAPIEx.SetError(Save)
                Exit Try
            End If

            If (Not IsArray(oFunctionSkill) Or UBound(oFunctionSkill) < 0) Then
                'no function skill record
                Save = -1
                oAPIEx.SetError(Save)
                Exit Try
            End If

            ' Existing rows are deleted only after at least one entry has matched, so input with
            ' no matching entry leaves the stored skills untouched.
            Save = deleteAllFunctionSkills(sFunctionId)
            If (Save <> 0) Then
                oAPIEx.SetError(Save)
                Exit Try
            End If

            ' Each insert is its own Execute call made after the delete. If a call throws partway
            ' through, Catch returns -1, while the delete and the earlier inserts stay applied.
            For lCount = 0 To UBound(oFunctionSkill)
                oEachFunctionSkill = oFunctionSkill(lCount)

                'Insert the record only if it is not in the database yet.
                sSQL = "SELECT 1 WHERE EXISTS(SELECT * FROM FunctionSkills WITH (NOLOCK) WHERE FunctionId=? AND SkillId=?)"

                ' The existence check makes repeated skills harmless. With two entries for skill A
                ' carrying competencies C1 and C2, the first entry inserts the FunctionSkills row
                ' and the second finds it and skips. Each competency still gets its own
                ' FunctionCompetency row.
                If (oUtility.Execute(mCPCon.ADOConnectionString, sSQL, _
                    New Object() {New Object() {"FunctionId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, oEachFunctionSkill.FunctionId}, New Object() {"SkillId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, oEachFunctionSkill.SkillId}}).EOF) Then

                    sSQL = "INSERT INTO FunctionSkills (FunctionId, SkillId) VALUES (?, ?)"

                    oUtility.Execute(mCPCon.ADOConnectionString, sSQL, _
                        New Object() {New Object() {"FunctionId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, oEachFunctionSkill.FunctionId}, New Object() {"SkillId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, oEachFunctionSkill.SkillId}})
                End If

                ' An empty SkillCompetencyId marks a skill-only entry, which adds no
                ' FunctionCompetency row.
                If (oEachFunctionSkill.SkillCompetencyId.Length <> 0) Then
                    sSQL = "SELECT 1 WHERE EXISTS(SELECT * FROM FunctionCompetency WITH (NOLOCK) WHERE FunctionId=? AND SkillId=? AND SkillCompetencyId=?)"

                    If (oUtility.Execute(mCPCon.ADOConnectionString, sSQL, _
                        New Object() {New Object() {"FunctionId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, oEachFunctionSkill.FunctionId}, New Object() {"SkillId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, oEachFunctionSkill.SkillId}, New Object() {"SkillCompetencyId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, oEachFunctionSkill.SkillCompetencyId}}).EOF) Then

                        sSQL = "INSERT INTO FunctionCompetency (FunctionId, SkillId, SkillCompetencyId) VALUES (?,?,?)"

                        oUtility.Execute(mCPCon.ADOConnectionString, sSQL, _
                            New Object() {New Object() {"FunctionId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, oEachFunctionSkill.FunctionId}, New Object() {"SkillId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, oEachFunctionSkill.SkillId}, New Object() {"SkillCompetencyId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, oEachFunctionSkill.SkillCompetencyId}})
                    End If
                End If
                oEachFunctionSkill = Nothing
            Next

            Save = 0
            Exit Try

        Catch oExcept As Exception
            ' Any exception thrown inside Try is recorded on oAPIEx, and the call reports -1.
            oAPIEx.CopyError(oExcept, True)
            Save = -1
        Finally
            ' Runs on every path, including each Exit Try, so whatever oAPIEx recorded reaches
            ' mCPEx and the logs.
            mCPEx.CopyError(oAPIEx)
            mCPEx.WriteLogs()
        End Try
    End Function


    ''' <summary>
    ''' Returns one object per distinct (SkillId, SkillCompetencyId) pair of the function. When no
    ''' row is found, the caller gets the one-element array created below, which holds a blank
    ''' object with empty ids rather than being an empty array.
    ''' </summary>
    Public Function GetFunctionSkills(ByVal sFunctionId As String) As ApiFunctionSkill()
        Dim oFunctionSkill() As ApiFunctionSkill
        oFunctionSkill = New ApiFunctionSkill() {New ApiFunctionSkill}

        Dim sSQL As String = ""
        Dim oRS As ADODB.Recordset
        Dim lRecIndex As Short
        Dim oEachFunctionSkill As ApiFunctionSkill
        Dim oStackFrame As New StackFrame
        Dim oAPIEx As ApiException = mCPEx.Clone
        Try
            mCPEx.SetSource(oStackFrame)
            oStackFrame = Nothing

            'validate connection
            If mCPCon.ValidateConnection <> CPERR_SUCCESS Then
                oAPIEx.SetError(CPERR_CONNECTION_NOT_VALID, "", True)
            End If

            If Not COMUtility.IsValidId(sFunctionId) Then
                oAPIEx.SetError(-607, "", True)
            End If

            ' The UNION lists skill-only links, with a NULL competency, alongside competency links
            ' and drops duplicate pairs. Skill A with competencies C1 and C2 yields (A, NULL), (A,
            ' C1) and (A, C2).
            sSQL = " SELECT SkillId, NULL AS SkillCompetencyId FROM FunctionSkills WITH (NOLOCK) WHERE FunctionId=? UNION SELECT SkillId, SkillCompetencyId FROM FunctionCompetency(NOLOCK) WHERE FunctionId=? "
            oRS = oUtility.Execute(mCPCon.ADOConnectionString, sSQL, New Object() {New Object() {"FunctionId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sFunctionId}, New Object() {"FunctionId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sFunctionId}})
            lRecIndex = 0

            If Not oRS.EOF Then
                ' The upper bound becomes RecordCount - 1, the last row index. When 3 rows
                ' are reported, slots 0 to 2 exist. Preserve keeps the
                ' initial empty entry in slot 0 until the first row overwrites it.
                ReDim Preserve oFunctionSkill(oRS.RecordCount - 1)
            End If

            'Load the function skills
            Do While Not oRS.EOF
                oEachFunctionSkill = New ApiFunctionSkill
                oEachFunctionSkill.FunctionId = sFunctionId
                oEachFunctionSkill.SkillId = COMUtility.DBNull2Empty(oRS.Fields.Item("SkillId").Value, DbType.String)
                ' DBNull2Empty turns the NULL from the FunctionSkills half into an empty string,
                ' the same marker Save uses for a skill-only entry.
                oEachFunctionSkill.SkillCompetencyId = COMUtility.DBNull2Empty(oRS.Fields.Item("SkillCompetencyId").Value, DbType.String)
                oFunctionSkill(lRecIndex) = oEachFunctionSkill
                oRS.MoveNext()
                lRecIndex = lRecIndex + 1
            Loop
        Catch oExcept As Exception
            oAPIEx.CopyError(oExcept, True)
        Finally
            mCPEx.CopyError(oAPIEx)
            mCPEx.WriteLogs()
        End Try

        Return oFunctionSkill
    End Function

    ''' <summary>
    ''' Builds a FunctionSkill element with FunctionId, SkillId and SkillCompetencyId children, the
    ''' shape Xml2Array and validateXML read. Several results wrapped in one root element can
    ''' therefore be passed to Save. The node belongs to its own new XmlDocument, so another
    ''' document must import it before appending it.
    ''' </summary>
    Public Function ToXml(ByVal oFunctionSkill As ApiFunctionSkill) As XmlNode
        Dim oXmlDoc As XmlDocument
        oXmlDoc = New XmlDocument

        oXmlDoc.LoadXml("<FunctionSkill><FunctionId/><SkillId/><SkillCompetencyId/></FunctionSkill>")
        oXmlDoc.SelectSingleNode("//FunctionId").InnerText = oFunctionSkill.FunctionId
        oXmlDoc.SelectSingleNode("//SkillId").InnerText = oFunctionSkill.SkillId
        oXmlDoc.SelectSingleNode("//SkillCompetencyId").InnerText = oFunctionSkill.SkillCompetencyId


        Return oXmlDoc.SelectSingleNode("//FunctionSkill")
    End Function

    Private Function Xml2Array(ByVal sXML As String) As ApiFunctionSkill()

        ' Starts with one blank object, so empty input, or a document without FunctionSkill
        ' elements, still returns a one-element array.
        Dim oFunctionSkill() As ApiFunctionSkill = New ApiFunctionSkill() {New ApiFunctionSkill}
        Dim oXmlDoc As XmlDocument
        Dim oXMLNodeList As XmlNodeList
        Dim lRecIndex As Short
        Dim oEachFunctionSkill As ApiFunctionSkill
        Dim oStackFrame As New StackFrame
        Dim oAPIEx As ApiException = mCPEx.Clone
        Try
            mCPEx.SetSource(oStackFrame)
            oStackFrame = Nothing

            lRecIndex = 0
            If (Len(sXML) = 0) Then
                Exit Try
            End If
            oXmlDoc = New XmlDocument
            oXmlDoc.LoadXml(sXML)


            ' The // path finds FunctionSkill elements at any depth, so the root wrapper added by
            ' validateXML needs no special handling.
            oXMLNodeList = oXmlDoc.SelectNodes("//FunctionSkill")
            If (oXMLNodeList.Count > 0) Then
                ReDim oFunctionSkill(oXMLNodeList.Count - 1)
                For lRecIndex = 0 To oXMLNodeList.Count - 1
                    oEachFunctionSkill = New ApiFunctionSkill
                    With oXMLNodeList.Item(lRecIndex)
                        ' Each element must carry all three children. If one is missing,
                        ' SelectSingleNode returns Nothing and the InnerText access throws. The
                        ' array is then returned with that slot and the later ones still Nothing.
                        oEachFunctionSkill.FunctionId = .SelectSingleNode("FunctionId").InnerText
                        oEachFunctionSkill.SkillId = .SelectSingleNode("SkillId").InnerText
                        oEachFunctionSkill.SkillCompetencyId = .SelectSingleNode("SkillCompetencyId").InnerText
                    End With
                    oFunctionSkill(lRecIndex) = oEachFunctionSkill
                Next

            End If
        Catch oExcept As Exception
            oAPIEx.CopyError(oExcept, True)
        Finally
            mCPEx.CopyError(oAPIEx)
            mCPEx.WriteLogs()
        End Try

        Return oFunctionSkill
    End Function

    ''' <summary>
    ''' Returns the accepted FunctionSkill elements wrapped in a root element. It returns an empty
    ''' string when the input is empty, when LoadXml throws on it, or when no element is accepted.
    ''' </summary>
    Private Function validateXML(ByVal sFunctionId As String, ByVal sXML As String) As String

        Dim oXmlDoc As XmlDocument
        Dim oXMLNodeList As XmlNodeList
        Dim oXMLNode As XmlNode
        Dim lRecIndex As Short = 0
        Dim sXMLOutput As String = ""
        Dim oStackFrame As New StackFrame
        Dim oAPIEx As ApiException = mCPEx.Clone
        Try
            mCPEx.SetSource(oStackFrame)
            oStackFrame = Nothing

            If (Len(sXML) = 0) Then
                Exit Try
            End If
            oXmlDoc = New XmlDocument
            oXmlDoc.LoadXml(sXML)

            oXMLNodeList = oXmlDoc.SelectNodes("//FunctionSkill")
            If (oXMLNodeList.Count > 0) Then

                For lRecIndex = 0 To oXMLNodeList.Count - 1
                    oXMLNode = oXMLNodeList.Item(lRecIndex)

                    With oXMLNode
                        ' Accepts an element when its formatted FunctionId equals sFunctionId and
                        ' its SkillId has text. SkillCompetencyId is not checked here, so an empty
                        ' one passes and later means a skill-only link.
                        If COMUtility.FormatGuid(.SelectSingleNode("FunctionId").InnerText) = sFunctionId And Len(.SelectSingleNode("SkillId").InnerText) > 0 Then
                            sXMLOutput = sXMLOutput & oXMLNode.OuterXml
                        End If
                    End With
                Next

            End If
            If Len(sXMLOutput) > 0 Then
                sXMLOutput = "<root>" & sXMLOutput & "</root>"
            End If
        Catch oExcept As Exception
            oAPIEx.CopyError(oExcept, True)
        Finally
            mCPEx.CopyError(oAPIEx)
            mCPEx.WriteLogs()
        End Try

        Return sXMLOutput
    End Function

    ''' <summary>
    ''' Checks FunctionId, SkillId and SkillCompetencyId in that order. It returns -607, -602 or
    ''' -603 for the first id that is empty or invalid, or 0 when all pass. Unlike Save, it requires
    ''' a competency id.
    ''' </summary>
    Private Function ValidateFunctionSkill(ByRef oFunctionSkill As ApiFunctionSkill) As Integer
        Dim oStackFrame As New StackFrame
        Dim oAPIEx As ApiException = mCPEx.Clone
        Try
            mCPEx.SetSource(oStackFrame)
            oStackFrame = Nothing

            With oFunctionSkill
                If Len(.FunctionId) = 0 OrElse Not COMUtility.IsValidId(.FunctionId) Then
                    ValidateFunctionSkill = -607
                    Exit Try
                End If

                If Len(.SkillId) = 0 OrElse Not COMUtility.IsValidId(.SkillId) Then
                    ValidateFunctionSkill = -602
                    Exit Try
                End If

                If Len(.SkillCompetencyId) = 0 OrElse Not COMUtility.IsValidId(.SkillCompetencyId) Then
                    ValidateFunctionSkill = -603
                    Exit Try
                End If
            End With
        Catch oExcept As Exception
            oAPIEx.CopyError(oExcept, True)
        Finally
            mCPEx.CopyError(oAPIEx)
            mCPEx.WriteLogs()
        End Try
    End Function

    ''' <summary>
    ''' Returns 0 when both deletes ran, CPERR_CONNECTION_NOT_VALID when the connection check fails,
    ''' and -1 when an exception is caught. The 0 is the default value of the return variable, since
    ''' nothing assigns it on success.
    ''' </summary>
    Private Function deleteAllFunctionSkills(ByVal sFunctionId As String) As Integer
        Dim sSQL As String = ""
        Dim oStackFrame As New StackFrame
        Dim oAPIEx As ApiException = mCPEx.Clone
        Try
            mCPEx.SetSource(oStackFrame)
            oStackFrame = Nothing

            'validate connection

            If mCPCon.ValidateConnection <> CPERR_SUCCESS Then
                deleteAllFunctionSkills = CPERR_CONNECTION_NOT_VALID
                oAPIEx.SetError(deleteAllFunctionSkills, "", False)
                Exit Try
            End If
            ' Competency rows go first, so no FunctionCompetency row for the function is left once
            ' its FunctionSkills rows are gone.
            sSQL = " DELETE FROM FunctionCompetency Where FunctionId=?"
            oUtility.Execute(mCPCon.ADOConnectionString, sSQL, "FunctionId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sFunctionId)
            sSQL = "DELETE FROM FunctionSkills Where FunctionId=?"
            oUtility.Execute(mCPCon.ADOConnectionString, sSQL, "FunctionId", ADODB.DataTypeEnum.adGUID, ADODB.ParameterDirectionEnum.adParamInput, 0, sFunctionId)
        Catch oExcept As Exception
            oAPIEx.CopyError(oExcept, True)
            deleteAllFunctionSkills = -1
        Finally
            mCPEx.CopyError(oAPIEx)
            mCPEx.WriteLogs()
        End Try

    End Function

    ''' <summary>
    ''' Deserialization does not run New, so initial's empty strings are never set. This hook puts
    ''' empty strings in place of Nothing, so checks such as Save's SkillCompetencyId.Length do not
    ''' meet Nothing.
    ''' </summary>
    <System.Runtime.Serialization.OnDeserialized> _
    Private Sub OnDeserialized(context As System.Runtime.Serialization.StreamingContext)
        ' Initialize all Nothing values to empty string until otherwise needed.
        If Me.FunctionId Is Nothing Then
            Me.FunctionId = String.Empty
        End If
        If Me.SkillCompetencyId Is Nothing Then
            Me.SkillCompetencyId = String.Empty
        End If
        If Me.SkillId Is Nothing Then
            Me.SkillId = String.Empty
        End If
    End Sub
End Class
