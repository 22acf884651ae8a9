' Web service for skill categories: adding, updating, listing all categories and fetching one.
' Each method sets the stack frame on mWSEx, validates and logs the input, and creates the shared
' apiObj with a new connection before calling the matching ApiSkillCategory method. The API's
' recorded errors and any caught exception are merged into mWSEx, which Finally copies into the
' returned wrapper before writing logs and clearing apiObj. Successful Add and Update remove both
' the skills cache and the category name/value list, because a category change affects both.
Option Explicit On 

Imports Albezo.CysaLia

<System.Web.Services.WebService(Namespace:="http://albezo.com/albezo/BrareLia/SkillCategory")> _
Public Class SkillCategory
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
    ''' Lives only for one web method call: it is assigned before the API call and set to Nothing in
    ''' Finally.
    ''' </summary>
    Private apiObj As ApiSkillCategory

    ''' <summary>
    ''' The string returned by ApiSkillCategory.Add decides cache removal. Any non-empty value
    ''' counts as success.
    ''' </summary>
    <System.Web.Services.WebMethod()> _
    Public Function Add(ByVal mySkillCategory As ApiSkillCategory) As Albezo.BrareLia.WSString
        Dim nReturnValue As New WSString
        mWSEx.SetSource(New StackFrame)

        Try
            ' The category is serialized for the log only above crtFlow. At or below that level
            ' nothing about the argument is logged.
            If mWSEx.LogLevel > Albezo.Base.UIBase.CPLogLevelType.crtFlow Then mWSEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.crtFramework, "mySkillCategory = " & vbNewLine & ApiException.SerializeToXML(mySkillCategory), "mySkillCategory")

            If IsNothing(mySkillCategory) Then
                mWSEx.SetError(Base.UIBase.ErrorNumber.Missing_Invalid_Parameter, "Invalid SkillCategory object.", False, "")
            End If

            apiObj = New ApiSkillCategory
            apiObj.CPConnection = getConnection()
            nReturnValue.value = apiObj.Add(mySkillCategory)

            ' A Nothing result makes Length throw, and the Catch then reports it instead of
            ' touching the cache.
            If nReturnValue.value.Length > 0 Then
                ' Unlike the skill service, neither key here depends on the submitted object, so
                ' the whole category list is dropped.
                CommonServices.CPCache.MemCache.CacheRemove( _
                New String() {CommonServices.CPCache.CacheKeys.Skills, CommonServices.CPCache.CacheKeys.SkillCategoriesNameValueList}, CommonServices.CPCache.CacheRegion.WebService, True)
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
    ''' Returns ApiSkillCategory.Update's Int32 code. Only 0 clears the two cache entries.
    ''' </summary>
    <System.Web.Services.WebMethod()> _
    Public Function Update(ByVal mySkillCategory As ApiSkillCategory) As Albezo.BrareLia.WSInt32
        Dim nReturnValue As New WSInt32
        mWSEx.SetSource(New StackFrame)

        Try
            If mWSEx.LogLevel > Albezo.Base.UIBase.CPLogLevelType.crtFlow Then mWSEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.crtFramework, "mySkillCategory = " & vbNewLine & ApiException.SerializeToXML(mySkillCategory), "mySkillCategory")

            If IsNothing(mySkillCategory) Then
                ' This code survives only if control leaves the Try before the API's result
                ' overwrites it.
                nReturnValue.value = Base.UIBase.ErrorNumber.Missing_Invalid_Parameter
                mWSEx.SetError(Base.UIBase.ErrorNumber.Missing_Invalid_Parameter, "Invalid SkillCategory object.", False, "")
            End If

            apiObj = New ApiSkillCategory
            apiObj.CPConnection = getConnection()
            nReturnValue.value = apiObj.Update(mySkillCategory)

            If nReturnValue.value = 0 Then
                CommonServices.CPCache.MemCache.CacheRemove( _
                New String() {CommonServices.CPCache.CacheKeys.Skills, CommonServices.CPCache.CacheKeys.SkillCategoriesNameValueList}, CommonServices.CPCache.CacheRegion.WebService, True)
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
    ''' Takes no input, so nothing is validated or logged before the API call. The DataSet comes
    ''' straight from ApiSkillCategory.GetSkillCategories.
    ''' </summary>
    <System.Web.Services.WebMethod()> _
    Public Function GetSkillCategories() As Albezo.BrareLia.WSDataSet
        Dim nReturnValue As New WSDataSet
        mWSEx.SetSource(New StackFrame)

        Try
            apiObj = New ApiSkillCategory
            apiObj.CPConnection = getConnection()
            nReturnValue.value = apiObj.GetSkillCategories()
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
    ''' Fetches one category wrapped in WSSkillCategory. The id check passes False as the second
    ''' argument to COMUtility.IsValidId, where every other id check in these services passes True.
    ''' </summary>
    <System.Web.Services.WebMethod()> _
    Public Function GetSkillCategory(ByVal sSkillCategoryId As String) As SkillCategory.WSSkillCategory
        Dim nReturnValue As New WSSkillCategory
        mWSEx.SetSource(New StackFrame)

        Try
            mWSEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.crtFramework, sSkillCategoryId, "sSkillCategoryId")

            ' The error is raised with an empty message, so only the error number tells the caller
            ' which parameter failed.
            If Not COMUtility.IsValidId(sSkillCategoryId, False) Then
                mWSEx.SetError(Base.UIBase.ErrorNumber.Missing_Invalid_Parameter, "", True, "")
            End If

            apiObj = New ApiSkillCategory
            apiObj.CPConnection = getConnection()
            nReturnValue.value = apiObj.GetSkillCategory(sSkillCategoryId)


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
    ''' Pairs one ApiSkillCategory with the WSException inherited from WSReturnBase.
    ''' </summary>
    Public Class WSSkillCategory
        Inherits WSReturnBase
        Public Property value As ApiSkillCategory
    End Class
End Class
