' Web service for skills: adding, updating, listing by category and fetching one skill. Each
' method follows the same order: it sets the stack frame on mWSEx, logs and checks the input, and
' creates the shared apiObj with a fresh connection. It then calls the matching ApiSkill method,
' merges the API's errors into mWSEx, and in Finally clears apiObj, copies mWSEx into the returned
' wrapper and writes the logs. Successful writes drop the skill caches, including the
' category-specific name/value list and the function-skill list, so cached lookups are rebuilt.
Option Explicit On 

Imports Albezo.CysaLia

<System.Web.Services.WebService(Namespace:="http://albezo.com/albezo/BrareLia/Skill")> _
Public Class Skill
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
    ''' The ApiSkill instance for the current call only; every method replaces it and sets it back
    ''' to Nothing in Finally.
    ''' </summary>
    Private apiObj As ApiSkill
    ''' <summary>
    ''' Returns the string from ApiSkill.Add. Only a non-empty string triggers cache removal.
    ''' </summary>
    <System.Web.Services.WebMethod()> _
    Public Function Add(ByVal mySkill As ApiSkill) As Albezo.BrareLia.WSString
        Dim nReturnValue As New WSString
        mWSEx.SetSource(New StackFrame)

        Try
            ' The skill is serialized into the log only when the log level is above crtFlow, so at
            ' lower levels the argument is not logged at all.
            If mWSEx.LogLevel > Albezo.Base.UIBase.CPLogLevelType.crtFlow Then mWSEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.crtFramework, "mySkill=" & vbNewLine & ApiException.SerializeToXML(mySkill), "mySkill")

            If IsNothing(mySkill) Then
                mWSEx.SetError(Base.UIBase.ErrorNumber.Missing_Invalid_Parameter, "Invalid Skill object.", False, "")
            End If

            apiObj = New ApiSkill
            apiObj.CPConnection = getConnection()
            nReturnValue.value = apiObj.Add(mySkill)

            ' A Nothing return from the API makes Length throw, and the Catch reports that as an
            ' error instead of removing caches.
            If nReturnValue.value.Length > 0 Then
                ' Three keys go at once. The category list key is the base key followed directly
                ' by SkillCategoryId, so a base key K and category 12 give K12.
                CommonServices.CPCache.MemCache.CacheRemove( _
                New String() {CommonServices.CPCache.CacheKeys.Skills, String.Format("{0}{1}", CommonServices.CPCache.CacheKeys.SkillNameValueList, mySkill.SkillCategoryId), CommonServices.CPCache.CacheKeys.FunctionSkillNameValueList}, CommonServices.CPCache.CacheRegion.WebService, True)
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
    ''' Returns ApiSkill.Update's Int32 code, and clears the same three cache entries as Add when it
    ''' is 0.
    ''' </summary>
    <System.Web.Services.WebMethod()> _
    Public Function Update(ByVal mySkill As ApiSkill) As Albezo.BrareLia.WSInt32
        Dim nReturnValue As New WSInt32
        mWSEx.SetSource(New StackFrame)

        Try
            If mWSEx.LogLevel > Albezo.Base.UIBase.CPLogLevelType.crtFlow Then mWSEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.crtFramework, "mySkill = " & vbNewLine & ApiException.SerializeToXML(mySkill), "mySkill")
            If IsNothing(mySkill) Then
                ' This preset error code reaches the caller only if control leaves the Try before
                ' the API result is assigned below.
                nReturnValue.value = Base.UIBase.ErrorNumber.Missing_Invalid_Parameter
                mWSEx.SetError(Base.UIBase.ErrorNumber.Missing_Invalid_Parameter, "Invalid Skill object.", True, "")
            End If

            apiObj = New ApiSkill
            apiObj.CPConnection = getConnection()
            nReturnValue.value = apiObj.Update(mySkill)

            ' 0 is the only value treated as success here; any other code leaves the caches
            ' untouched.
            If nReturnValue.value = 0 Then
                CommonServices.CPCache.MemCache.CacheRemove( _
                New String() {CommonServices.CPCache.CacheKeys.Skills, String.Format("{0}{1}", CommonServices.CPCache.CacheKeys.SkillNameValueList, mySkill.SkillCategoryId), CommonServices.CPCache.CacheKeys.FunctionSkillNameValueList}, CommonServices.CPCache.CacheRegion.WebService, True)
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
    ''' Lists the skills of one category as a DataSet. The category id must pass
    ''' COMUtility.IsValidId with True, as the other id checks in this class do.
    ''' </summary>
    <System.Web.Services.WebMethod()> _
    Public Function GetSkills(ByVal sSkillCategoryId As String) As Albezo.BrareLia.WSDataSet
        Dim nReturnValue As New WSDataSet
        mWSEx.SetSource(New StackFrame)

        Try
            mWSEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.crtFramework, sSkillCategoryId, "sSkillCategoryId")

            If Not COMUtility.IsValidId(sSkillCategoryId, True) Then
                mWSEx.SetError(Base.UIBase.ErrorNumber.Missing_Invalid_Parameter, "SkillCategoryId", True, "")
            End If

            apiObj = New ApiSkill
            apiObj.CPConnection = getConnection()
            'this api calls returns the response as a dataset so the values are set here
            nReturnValue.value = apiObj.GetSkills(sSkillCategoryId)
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
    ''' Wraps the single ApiSkill from the API in WSSkill. The value is whatever GetSkill returns,
    ''' and it stays unset if an exception occurs before assignment.
    ''' </summary>
    <System.Web.Services.WebMethod()> _
    Public Function GetSkill(ByVal sSkillId As String) As Skill.WSSkill
        Dim nReturnValue As New WSSkill
        mWSEx.SetSource(New StackFrame)

        Try
            mWSEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.crtFramework, sSkillId, "sSkillId")

            If Not COMUtility.IsValidId(sSkillId, True) Then
                mWSEx.SetError(Base.UIBase.ErrorNumber.Missing_Invalid_Parameter, "sSkillId", True, "")
            End If

            apiObj = New ApiSkill
            apiObj.CPConnection = getConnection()
            nReturnValue.value = apiObj.GetSkill(sSkillId)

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
    ''' Pairs one ApiSkill with the WSException inherited from WSReturnBase.
    ''' </summary>
    Public Class WSSkill
        Inherits WSReturnBase
        Public Property value As ApiSkill
    End Class
End Class
