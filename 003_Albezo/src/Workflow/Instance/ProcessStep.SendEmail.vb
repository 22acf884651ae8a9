' Publishes survey invitations for one workflow process step instance and queues the emails that
' carry them. WFSendEmail creates a data-access object from the class's connection settings and
' picks a language id. It then calls the WorkflowSendMail stored procedure. When the type is
' SURVEY, each usable returned row is added to a survey list through AddSurveyList, gets a link
' from GetSurveyLink and is queued through AddEmailQueue. The survey status is updated once per
' call.
#Region "Imports"

Imports System.Globalization
Imports System.Text
Imports System.Web
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices.Enumerations
Imports Albezo.CommonServices
Imports Albezo.CommonServices.GenericTypes
Imports Albezo.Workflow.Definition
Imports Albezo.Workflow.Instance.ProcessStepParticipants
Imports ContactData = Albezo.BusinessServices.Contact
Imports Albezo.CommonServices.DataAccess.Schema
Imports System.Dynamic
Imports System.Data.SqlClient
Imports System.Configuration
Imports Albezo.CommonServices.Enumerations.Search

Imports DataRow = System.Data.DataRow

#End Region

Namespace Workflow.Instance


  Partial Public Class ProcessStep

#Region "Methodes"
    Private Sub WFSendEmail(ByVal sProcessStepInstanceId As String, Optional ByVal sType As String = "")
      Dim sMessageContent As New StringBuilder
      Dim sToList As String = String.Empty
      Dim sBCCList As String = String.Empty
      Dim sCCList As String = String.Empty
      Dim sEmailFrom As String = String.Empty
      Dim dsResult As New DataSet
      Dim dsEmailDetails As New DataSet
      Dim ds As DataSet = New DataSet()
      Dim dsGroupParticipant As New DataSet
      Dim dtSendEmail As New DataTable
      Dim drSendEmail As DataRow
      Dim impersonateUserId As String = String.Empty
      Dim sLegalEntityId As String = String.Empty
      Dim sAccountingPeriodId As String = String.Empty
      Dim isCancelled As String = String.Empty
      Dim isOneTime As Boolean = False
      Dim surveySent As Boolean = False
      Dim surveySendDate As String = String.Empty
      Dim surveyStatus As String = String.Empty
      Dim email As String = String.Empty
      Dim useProcessOwnerEmail As Boolean = False
      Dim isITD As Boolean = False
      Dim langId As String
      Dim objUtils As DBAccess = Nothing
      Dim filter As String = String.Empty
      Dim dbParamCol As New ArrayList
      Dim sentToAllUsers As Boolean = False
      Dim sDataKey As String = String.Empty
      Dim participantId As String
      Dim sCultureId As String
      Dim sLookupCultureId As String
      Dim emailMode As Globals.EmailModeType

      Try
        ' An empty sConnString selects the default DBAccess constructor; otherwise the class's
        ' connection and provider strings are used, and the same test below picks the
        ' globalization setup.
        If String.Compare(sConnString, String.Empty) = 0 Then
          objUtils = New DBAccess()
        Else
          objUtils = New DBAccess(sConnString, sProviderString)
        End If

        If sConnString = String.Empty Then
          Dim cpGlobalization As Globalization = New Globalization()
          ' This branch reads HttpContext.Current.Request with no null check, so it expects to run
          ' inside a web request.
          Dim request As HttpRequest = System.Web.HttpContext.Current.Request
          cpGlobalization.CP_SetLocale(request.ServerVariables("HTTP_ACCEPT_LANGUAGE"))
          langId = cpGlobalization.LangId

          'Added the following code to support DirectMail ITD extension.  
          'By default, ITD company employee will not receive email notification sent by Workflow. 
          If System.Configuration.ConfigurationManager.AppSettings("CompanyProfile").ToUpper().Equals("ITD") Then
            isITD = True
          End If

        Else
          ' With an explicit connection, globalization is loaded through that connection with the
          ' "PSA" argument, and the locale comes from the request header when one exists.
          Dim cpGlobalization As Globalization = New Globalization(sProviderString, sConnString, "PSA")
          If System.Web.HttpContext.Current IsNot Nothing Then
            Dim request As HttpRequest = System.Web.HttpContext.Current.Request
            cpGlobalization.CP_SetLocale(request.ServerVariables("HTTP_ACCEPT_LANGUAGE"))
          Else
            ' Outside a web request the thread's culture name, such as "en-US", sets the locale
            ' instead.
            cpGlobalization.CP_SetLocale(CultureInfo.CurrentCulture.Name)
          End If
          langId = cpGlobalization.LangId
        End If

        ' The step id is converted to a Guid; language and ITD flag let the procedure choose the
        ' message text and recipients.
        dbParamCol.Add(New CPDBParameter("@ProcessStepInstanceId", DbType.Guid, Utility.GetGUID(sProcessStepInstanceId)))
        dbParamCol.Add(New CPDBParameter("@Type", DbType.String, sType))
        dbParamCol.Add(New CPDBParameter("@Language", DbType.String, langId))
        dbParamCol.Add(New CPDBParameter("@ITD", DbType.Boolean, isITD))

        ' The procedure's first table is read only in the SURVEY case, and iCommandTimeOut bounds
        ' its run time.
        dsEmailDetails = objUtils.ExecuteDataSet("WorkflowSendMail", dbParamCol, CommandType.StoredProcedure, MissingSchemaAction.Add, iCommandTimeOut)

        Dim sEmailAddress As String = String.Empty

        Dim sCurrentDate As String = String.Empty

        ' The comparison ignores case, so "survey" also matches; for any other type the procedure
        ' runs but its rows are not processed here.
        If sType.ToUpper() = "SURVEY" Then          'send survey email
          dtSendEmail = dsEmailDetails.Tables(0)
          If dtSendEmail.Rows.Count > 0 Then
            'Publish surveys
            For Each drSendEmail In dtSendEmail.Rows
              ' Rows whose first column is DBNull are skipped entirely, so they get no list entry,
              ' link or email.
              If drSendEmail(0).GetType IsNot GetType(DBNull) Then
                ' This per-recipient id goes to both AddSurveyList and GetSurveyLink, so each link
                ' matches that recipient's list entry.
                Dim sNewGuid As String = Guid.NewGuid().ToString().ToUpper()
                'if tag is manually specified, generate entity tokens for weblink creation.
                If CBool(drSendEmail("ManualTags")) AndAlso Not sDataKey.Length > 0 Then
                  'create a survey prompt and populate tokens
                  sDataKey = Guid.NewGuid().ToString()
                  ' sDataKey is empty only until the first row with ManualTags set, so a single
                  ' prompt is created and every later row reuses the same key.
                  AddPromptSurvey(drSendEmail("SurveyId").ToString(), drSendEmail("EntityId").ToString(), sDataKey, drSendEmail("EntityAbbr").ToString(), drSendEmail("EntityName").ToString())
                End If

                participantId = drSendEmail("ContactID").ToString()
                AddSurveyList(CStr(drSendEmail("EmailAddress")), drSendEmail, sProcessStepInstanceId, participantId, sDataKey, sNewGuid)
                ' The flag limits the status update to one call, made with the SurveyId of the
                ' first usable row.
                If Not surveySent Then
                  UpdateSurveyStatus(drSendEmail("SurveyId").ToString())
                  surveySent = True
                End If

                Dim strLink As String = GetSurveyLink(drSendEmail("SurveyId").ToString(), sNewGuid, sDataKey)
                AddEmailQueue(CStr(drSendEmail("EmailAddress")), drSendEmail, strLink)
              End If
            Next
          End If
        End If

      Catch ex As Exception
        ' A new exception keeps the original message and inner exception but not the caught
        ' exception itself.
        Throw New Exception(ex.Message, ex.InnerException)
      Finally
        ' Cleanup runs on success and on failure, disposing the data sets and releasing the
        ' data-access object.
        If ds IsNot Nothing Then
          ds.Dispose()
          ds = Nothing
        End If
        If dsEmailDetails IsNot Nothing Then
          dsEmailDetails.Dispose()
          dsEmailDetails = Nothing
        End If
        If objUtils IsNot Nothing Then
          objUtils.ReleaseObjects()
          objUtils = Nothing
        End If
      End Try

    End Sub

#End Region
  End Class

End Namespace
