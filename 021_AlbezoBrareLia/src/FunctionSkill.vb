' Exposes the links between a function and its skills as a web service. GetFunctionSkills reads
' one function's links through ApiFunctionSkill and copies them into a WSFunctionSkillArray. Save
' turns each submitted link into a FunctionSkill element via ToXml, wraps them in a single root
' element and passes that string to ApiFunctionSkill.Save. Every web method creates the shared
' apiObj field, connects it with getConnection and sets it to Nothing in Finally. Errors from the
' API object or from exceptions are gathered in mWSEx, copied into the returned wrapper's
' WSException and then logged.
Option Explicit On 

Imports Albezo.CysaLia
Imports System.Xml

<System.Web.Services.WebService(Namespace:="http://http://albezo.com/albezo/BrareLia/FunctionSkill")> _
Public Class FunctionSkill
    Inherits WSBase

#Region " Web Services Designer Generated Code "

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    'This call is required by the Web Services Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        'CODEGEN: This procedure is required by the Web Services Designer
        'Do not modify it using the code editor.
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'NOTE: The following procedure is required by the Web Services Designer
    'It can be modified using the Web Services Designer.  
    'Do not modify it using the code editor.
    Private components As System.ComponentModel.IContainer

#End Region


    ''' <summary>
    ''' Set after validation and cleared in every Finally, so it holds an API object only while one
    ''' web method runs.
    ''' </summary>
    Private apiObj As ApiFunctionSkill

    ''' <summary>
    ''' If the API returns an empty array, the caller gets the wrapper made by the parameterless
    ''' constructor, whose value array was never allocated, so a Nothing value means no links rather
    ''' than an error.
    ''' </summary>
    <System.Web.Services.WebMethod()> _
   Public Function GetFunctionSkills(ByVal sFunctionId As String) As WSFunctionSkillArray
        Dim aryFunctionSkill() As ApiFunctionSkill
        Dim WSFunctionSkills As New WSFunctionSkillArray
        Dim i As Object, ii As Integer
        ' The current stack frame is handed to mWSEx before any logging or error reporting in this
        ' call.
        mWSEx.SetSource(New StackFrame)
        Try
            mWSEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.crtFramework, sFunctionId, "sFunctionId")

            If Not COMUtility.IsValidId(sFunctionId, True) Then
                mWSEx.SetError(-10, "Invalid or missing parameter", True, "")
            End If

            apiObj = New ApiFunctionSkill
            apiObj.CPConnection = getConnection()
            aryFunctionSkill = apiObj.GetFunctionSkills(sFunctionId)

            ' A Nothing result from the API makes this Length check throw, which lands in the
            ' Catch below as an error on the wrapper.
            If aryFunctionSkill.Length > 0 Then
                ' The array gets exactly one slot per link (3 links give indexes 0 to 2), and the
                ' running index ii fills them in order.
                WSFunctionSkills = New WSFunctionSkillArray(aryFunctionSkill.Length)
                ii = 0
                For Each i In aryFunctionSkill
                    WSFunctionSkills.value.SetValue(i, ii)
                    ii = ii + 1
                Next
            End If

            mWSEx.CopyError(apiObj.CPException, False)

        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            apiObj = Nothing
            ' This runs in Finally, so the caller receives the collected errors whether the query
            ' succeeded, failed inside the API or threw.
            WSFunctionSkills.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try

        Return WSFunctionSkills
    End Function

    ''' <summary>
    ''' Sends all submitted links for one function in one API call, and returns the API's Int32
    ''' code, which is checked against 0 below.
    ''' </summary>
    <System.Web.Services.WebMethod()> _
    Public Function Save(ByVal sFunctionId As String, ByVal myFunctionSkills() As ApiFunctionSkill) As WSInt32

        Dim nReturnValue As New WSInt32
        Dim xmlinput As New WSXmlNode
        Dim i As Integer = 0
        Dim sData As String = String.Empty
        Dim FunctionSkill As ApiFunctionSkill

        mWSEx.SetSource(New StackFrame)
        Try
            mWSEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.crtFramework, sFunctionId, "sFunctionId")
            mWSEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.crtFramework, "myFunctionSkills = " & vbNewLine & ApiException.SerializeToXML(myFunctionSkills), "")

            If Not COMUtility.IsValidId(sFunctionId, True) OrElse Not IsArray(myFunctionSkills) Then
                nReturnValue.value = -10
                mWSEx.SetError(-10, "Invalid sFunctionId or the Array myFunctionSkills is empty", True, "")
            End If

            apiObj = New ApiFunctionSkill
            apiObj.CPConnection = getConnection()
            ' Two skills give
            ' <root><FunctionSkill>…</FunctionSkill><FunctionSkill>…</FunctionSkill></root>. A
            ' Nothing entry still adds a FunctionSkill element, with empty children.
            sData = "<root>"

            For i = 0 To UBound(myFunctionSkills)
                FunctionSkill = myFunctionSkills.GetValue(i)
                xmlinput = ToXml(FunctionSkill)

                If Not IsNothing(xmlinput) Then
                    sData = sData & xmlinput.value.OuterXml
                End If
            Next
            sData = sData & "</root>"
            ' When control gets here, this overwrites the -10 set by the validation branch.
            nReturnValue.value = apiObj.Save(sFunctionId, sData)

            'If sucessful, remove the cache
            If nReturnValue.value = 0 Then
                ' Only a result of 0 drops the cached function-skill name/value list in the web
                ' service region, so later readers rebuild it.
                CommonServices.CPCache.MemCache.CacheRemove(CommonServices.CPCache.CacheKeys.FunctionSkillNameValueList, CommonServices.CPCache.CacheRegion.WebService, True)
            End If
            mWSEx.CopyError(apiObj.CPException, False)

        Catch ex As Exception
            mWSEx.CopyError(ex, False)
        Finally
            apiObj = Nothing
            nReturnValue.WSException.CopyError(mWSEx, False)
            mWSEx.WriteLogs(False)
        End Try

        Return nReturnValue
    End Function

    ''' <summary>
    ''' Fills a fixed template of FunctionId, SkillId and SkillCompetencyId, passing each field
    ''' through Utility.Null2Empty first. For Nothing input the three elements stay empty. A new
    ''' WSXmlNode is always returned, and the method is itself callable as a web method.
    ''' </summary>
    <System.Web.Services.WebMethod()> Public Function ToXml(ByVal oFunctionSkill As ApiFunctionSkill) As WSXmlNode

        Dim value As New WSXmlNode
        Dim xmldoc As New XmlDocument
        xmldoc.LoadXml("<FunctionSkill><FunctionId/><SkillId/><SkillCompetencyId/></FunctionSkill>")

        If Not IsNothing(oFunctionSkill) Then
            With oFunctionSkill
                xmldoc.GetElementsByTagName("FunctionId").Item(0).InnerText = Utility.Null2Empty(.FunctionId)
                xmldoc.GetElementsByTagName("SkillId").Item(0).InnerText = Utility.Null2Empty(.SkillId)
                xmldoc.GetElementsByTagName("SkillCompetencyId").Item(0).InnerText = Utility.Null2Empty(.SkillCompetencyId)
            End With
        End If

        ' The FunctionSkill node is returned instead of the whole document, so Save can append its
        ' OuterXml straight into the root string.
        value.value = xmldoc.SelectSingleNode("//FunctionSkill")
        Return value
    End Function

    ''' <summary>
    ''' Pairs one ApiFunctionSkill with the WSException inherited from WSReturnBase.
    ''' </summary>
    Public Class WSFunctionSkill
        Inherits WSReturnBase
        Public Property value As ApiFunctionSkill
    End Class

    ''' <summary>
    ''' This is the return type of GetFunctionSkills. Callers can meet either an allocated array or
    ''' a Nothing value.
    ''' </summary>
    Public Class WSFunctionSkillArray
        Inherits WSReturnBase
        Public Property value As ApiFunctionSkill()
        Sub New()
        End Sub
        ''' <summary>
        ''' Size 3 runs ReDim _value(2) on the auto property's backing field, giving three slots.
        ''' Size 0 or less leaves it unallocated.
        ''' </summary>
        Sub New(ByVal Size As Integer)
            If Size >= 1 Then ReDim _value(Size - 1)
        End Sub
    End Class


End Class
