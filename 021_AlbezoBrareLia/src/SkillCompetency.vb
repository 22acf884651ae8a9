' Web service for skill competencies: adding, updating, listing them for a skill and fetching one.
' Every method uses the same sequence: set the stack frame on mWSEx, log and validate the input,
' and create the shared apiObj on a fresh connection. It then calls the matching
' ApiSkillCompetency method and merges its errors. Finally clears apiObj, copies mWSEx into the
' returned wrapper and writes the logs. Successful writes remove the skills cache and the
' competency name/value list whose key combines the competency's category and skill ids.
Option Explicit On 

Imports Albezo.CysaLia

<System.Web.Services.WebService(Namespace:="http://albezo.com/albezo/BrareLia/SkillCompetency")> _
Public Class SkillCompetency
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
    ''' Holds the ApiSkillCompetency object for one call only, and is reset to Nothing in each
    ''' Finally.
    ''' </summary>
    Private apiObj As ApiSkillCompetency

    ''' <summary>
    ''' The string returned by the API decides whether caches are removed; only a non-empty value
    ''' does so.
    ''' </summary>
    <System.Web.Services.WebMethod()> _
    Public Function Add(ByVal mySkillCompetency As ApiSkillCompetency) As Albezo.BrareLia.WSString
        Dim nReturnValue As New WSString
        mWSEx.SetSource(New StackFrame)

        Try
            ' Unlike the other services, the log label is P1 and the name argument is empty. The
            ' object is serialized only above crtFlow.
            If mWSEx.LogLevel > Albezo.Base.UIBase.CPLogLevelType.crtFlow Then mWSEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.crtFramework, "P1=" & vbNewLine & ApiException.SerializeToXML(mySkillCompetency), "")

            If IsNothing(mySkillCompetency) Then
                mWSEx.SetError(Base.UIBase.ErrorNumber.Missing_Invalid_Parameter, "Invalid SkillCompetency object.", False, "")
            End If

            apiObj = New ApiSkillCompetency
            apiObj.CPConnection = getConnection()
            nReturnValue.value = apiObj.Add(mySkillCompetency)

            ' If the API returns Nothing, Length throws and the Catch reports it, so no cache
            ' entry is removed.
            If nReturnValue.value.Length > 0 Then
                ' The competency key is the base key followed by SkillCategoryId and then SkillId
                ' with no separator, so base K, category 3 and skill 45 give K345.
                CommonServices.CPCache.MemCache.CacheRemove( _
                New String() {CommonServices.CPCache.CacheKeys.Skills, String.Format("{0}{1}{2}", CommonServices.CPCache.CacheKeys.SkillCompetencyNameValueList, mySkillCompetency.SkillCategoryId, mySkillCompetency.SkillId)}, CommonServices.CPCache.CacheRegion.WebService, True)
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
    ''' Returns ApiSkillCompetency.Update's Int32 code, and removes the same two cache keys as Add
    ''' when the code is 0.
    ''' </summary>
    <System.Web.Services.WebMethod()> _
    Public Function Update(ByVal mySkillCompetency As ApiSkillCompetency) As Albezo.BrareLia.WSInt32
        Dim nReturnValue As New WSInt32
        mWSEx.SetSource(New StackFrame)

        Try
            If mWSEx.LogLevel > Albezo.Base.UIBase.CPLogLevelType.crtFlow Then mWSEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.crtFramework, "P1=" & vbNewLine & ApiException.SerializeToXML(mySkillCompetency), "")

            If IsNothing(mySkillCompetency) Then
                ' This preset code is returned only if control leaves the Try before the API
                ' result overwrites it.
                nReturnValue.value = Base.UIBase.ErrorNumber.Missing_Invalid_Parameter
                mWSEx.SetError(Base.UIBase.ErrorNumber.Missing_Invalid_Parameter, "Invalid SkillCompetency object.", False, "")
            End If

            apiObj = New ApiSkillCompetency
            apiObj.CPConnection = getConnection()
            nReturnValue.value = apiObj.Update(mySkillCompetency)

            ' 0 is the only success value here; any other code keeps the cached lists.
            If nReturnValue.value = 0 Then
                CommonServices.CPCache.MemCache.CacheRemove( _
                New String() {CommonServices.CPCache.CacheKeys.Skills, String.Format("{0}{1}{2}", CommonServices.CPCache.CacheKeys.SkillCompetencyNameValueList, mySkillCompetency.SkillCategoryId, mySkillCompetency.SkillId)}, CommonServices.CPCache.CacheRegion.WebService, True)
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
    ''' Lists the competencies of one skill as a DataSet. The error for a bad id names SkillId and
    ''' passes False as the third SetError argument.
    ''' </summary>
    <System.Web.Services.WebMethod()> _
    Public Function GetSkillCompetencies(ByVal sSkillId As String) As Albezo.BrareLia.WSDataSet
        Dim nReturnValue As New WSDataSet
        mWSEx.SetSource(New StackFrame)

        Try
            mWSEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.crtFramework, sSkillId, "sSkillId")
            ' Ids are checked with COMUtility.IsValidId and True, like the lookups in the skill
            ' and function-skill services.
            If Not COMUtility.IsValidId(sSkillId, True) Then
                mWSEx.SetError(Base.UIBase.ErrorNumber.Missing_Invalid_Parameter, "SkillId", False, "")
            End If

            apiObj = New ApiSkillCompetency
            apiObj.CPConnection = getConnection()
            nReturnValue.value = apiObj.GetSkillCompetencies(sSkillId)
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
    ''' Wraps one ApiSkillCompetency from the API. If an exception occurs first, the value stays
    ''' unset and the error travels in WSException.
    ''' </summary>
    <System.Web.Services.WebMethod()> _
    Public Function GetSkillCompetency(ByVal sSkillCompetencyId As String) As SkillCompetency.WSSkillCompetency
        Dim nReturnValue As New WSSkillCompetency
        mWSEx.SetSource(New StackFrame)

        Try
            mWSEx.SetLogs(Albezo.Base.UIBase.CPLogLevelType.crtFramework, sSkillCompetencyId, "sSkillCompetencyId")
            If Not COMUtility.IsValidId(sSkillCompetencyId, True) Then
                mWSEx.SetError(Base.UIBase.ErrorNumber.Missing_Invalid_Parameter, "sSkillCompetencyId", False, "")
            End If

            apiObj = New ApiSkillCompetency
            apiObj.CPConnection = getConnection()
            nReturnValue.value = apiObj.GetSkillCompetency(sSkillCompetencyId)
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
    ''' Pairs one ApiSkillCompetency with the WSException inherited from WSReturnBase.
    ''' </summary>
    Public Class WSSkillCompetency
        Inherits WSReturnBase
        Public Property value As ApiSkillCompetency
    End Class
End Class
