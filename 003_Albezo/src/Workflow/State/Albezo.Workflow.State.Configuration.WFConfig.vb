' Reads and saves which workflow entities have workflow enabled, with each public call first
' checking the WFA feature for the caller's token. GetWFConfiguration returns the non-deleted
' WorkflowEntity rows with names localized for the request language. The constructor sets up that
' language from the HTTP Accept-Language header and reads the CompanyProfile setting.
' SaveWFConfiguration takes an XML list of entity elements and updates each entity's Enabled flag
' and the matching metadata NotEditable flag. For every entity turned off, it removes the entity's
' triggers and cancels its open workflow processes and steps, then clears the entity-field and
' help-text cache regions.
Imports System.Configuration
Imports System.Web
Imports System.Xml
Imports Albezo.CommonServices.CPCache
Imports Albezo.CommonServices.DataAccess
Imports Albezo.Workflow.ProcessInstance

Namespace Workflow.State

    ''' <summary>
    ''' The class provides the methods to manage WF configuration of WorkflowEntity table.
    ''' </summary>
    Public Class WFConfig
        Inherits Albezo.Core.BusinessBase
#Region "Declarations"
        ''' <summary>
        ''' Holds the locale set in the constructor; its LangId is bound as the language parameter
        ''' of the name lookup query.
        ''' </summary>
        Private oGlobal As New Global.Albezo.CommonServices.Globalization
        ''' <summary>
        ''' Bound as the second lookup parameter; stays "0" unless the CompanyProfile app setting
        ''' equals ITD in any letter case.
        ''' </summary>
        Private sITD As String = "0"
#End Region

#Region "Constructors"

        ''' <summary>
        ''' Needs a current HTTP request, because locale setup reads its Accept-Language header.
        ''' </summary>
        Public Sub New()
            InitializePageContents()
        End Sub

#End Region

#Region "Properties"

#End Region

#Region "Methods"

        Public Function GetWFConfiguration(ByVal oToken As Core.SecurityToken) As DataSet

            ' Callers without the WFA feature get an exception before any database access.
            If CommonServices.CPFeatures.CheckFeature(oToken.ResourceId, "WFA") = False Then
                Throw New Exception("Albezo.Workflow.State.WFConfiguration.GetWFConfiguration() - User Does not have required feature!")
            End If

            Try

                Return GetConfiguration()
            Catch ex As Exception
                Throw ex
            End Try

        End Function

        Public Sub SaveWFConfiguration(ByVal oToken As Core.SecurityToken, ByVal sResourceId As String, ByVal sXml As String)

            ' All three arguments are required: sResourceId is recorded as UpdatedBy and in the
            ' cancellation logs, and sXml holds the entity list.
            If oToken Is Nothing Or sResourceId Is Nothing Or sXml Is Nothing Then
                Throw New ArgumentException
            End If

            If CommonServices.CPFeatures.CheckFeature(oToken.ResourceId, "WFA") = False Then
                Throw New Exception("Albezo.Workflow.State.WFConfiguration.SaveWFConfiguration() - User Does not have required feature!")
            End If

            Try

                SaveConfiguration(sResourceId, sXml)

            Catch ex As Exception
                Throw ex
            End Try

        End Sub

        Private Function GetConfiguration() As DataSet

            Dim oDBO As New Global.Albezo.CommonServices.DataAccess.DBAccess
            Dim oDS As New DataSet
            Dim sSQL As String = String.Empty
            Dim oParams As New ArrayList

            Try
                ' Entities with a PageContentId take their display name from the string lookup
                ' function in the requested language, and the others use the stored Name. The two
                ' ? markers are positional, so LangId must be added before ITD.
                sSQL = "select entity, case when PageContentId IS NULL then Name else dbo.F_GetStringLookUp(?, PageContentId, ? ) end as Name, description, enabled from WorkflowEntity where deleted = 0x0 order by name"
                oParams.Add(New CPDBParameter("@LangId", DbType.String, oGlobal.LangId & String.Empty))
                oParams.Add(New CPDBParameter("@ITD", DbType.String, sITD))
                oDS = oDBO.ExecuteDataSet(sSQL, oParams, CommandType.Text, MissingSchemaAction.Add, 0)

                Return oDS

            Catch ex As Exception
                Throw New Exception(ex.Message, ex)
            Finally

                If oDS IsNot Nothing Then
                    oDS.Dispose()
                    oDS = Nothing
                End If

                If oDBO IsNot Nothing Then
                    oDBO.ReleaseObjects()
                    oDBO = Nothing
                End If

            End Try

        End Function

        Private Sub SaveConfiguration(ByVal sResourceId As String, ByVal sXml As String)

            Dim sSQL As String = String.Empty
            Dim sSQL2 As String = String.Empty
            Dim oDoc As New XmlDocument
            Dim oDBO As New DBAccess
            Dim oParams As ArrayList = Nothing
            Dim oList As XmlNodeList
            Dim oNode As XmlNode
            Dim bEnabled As Boolean = False
            Dim sEntity As String = String.Empty

            Try
                ' Expects entity elements anywhere in the document, each with id and enabled
                ' children. For example, <entity><id>expense</id><enabled>false</enabled></entity>
                ' disables EXPENSE, sets its NotEditable to false and then cancels its open
                ' workflows.
                oDoc.LoadXml(sXml)
                ' Both updates compare upper(Entity) with the uppercased id, so matching ignores
                ' letter case.
                sSQL = "UPDATE WorkflowEntity Set Enabled=?, UpdatedBy=?, UpdatedOn=getDate() WHERE upper(Entity)=?"
                ' NotEditable mirrors the Enabled value and touches only metadata rows that allow
                ' workflow.
                sSQL2 = "UPDATE CPMetaData SET NotEditable=? WHERE upper(Entity)=? and AllowWF=1"

                oList = oDoc.SelectNodes("//entity")
                For Each oNode In oList
                    bEnabled = CType(oNode.SelectSingleNode("enabled").InnerText, Boolean)
                    sEntity = oNode.SelectSingleNode("id").InnerText.ToUpper

                    oParams = New ArrayList
                    oParams.Add(New CPDBParameter("@Enabled", DbType.Boolean, bEnabled))
                    oParams.Add(New CPDBParameter("@UpdatedBy", DbType.Guid, CommonServices.Utility.GetGUID(sResourceId)))
                    oParams.Add(New CPDBParameter("@Entity", DbType.String, sEntity))
                    oDBO.ExecuteNonQuery(sSQL, oParams, CommandType.Text, 0)

                    oParams = New ArrayList
                    oParams.Add(New CPDBParameter("@NotEditable", DbType.Boolean, bEnabled))
                    oParams.Add(New CPDBParameter("@Entity", DbType.String, sEntity))
                    oDBO.ExecuteNonQuery(sSQL2, oParams, CommandType.Text, 0)

                    ' Disabling an entity also cancels its open processes, while enabling leaves
                    ' existing workflow data alone.
                    If bEnabled = False Then
                        CancelWorkflow(sResourceId, sEntity)
                    End If

                Next

                ' Caches are cleared once, after the loop, and not at all when the XML had no
                ' entity elements.
                If oList.Count > 0 Then
                    MemCache.CacheClearRegion(CacheRegion.EntityFields, True)
                    MemCache.CacheClearRegion(CacheRegion.HelpTextFields, True)
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally

                If oDBO IsNot Nothing Then
                    oDBO.ReleaseObjects()
                End If
            End Try

        End Sub

        ''' <summary>
        ''' Runs on the base class connection opened below, and every command is created on
        ''' oConnection. Parameters bind by position, so the AddParameter order must follow the ?
        ''' order whatever the parameter names are.
        ''' </summary>
        Private Sub CancelWorkflow(ByVal sResourceId As String, ByVal sEntity As String)

            Dim oDA As IDataAdapter
            Dim oCmd As IDbCommand = Nothing
            Dim oDS As New DataSet
            Dim oDSProcessStep As New DataSet
            Dim sSQL As String = String.Empty
            Dim sSQL2 As String = String.Empty
            Dim oPL As New ProcessLog
            Dim oCmdBuilder As Object
            Dim oCmd1 As IDbCommand = Nothing
            Dim oDAStep As IDataAdapter = Nothing
            Dim oDRProcess As DataRow
            Dim oDRStep() As DataRow
            Dim i As Integer = 0
            Dim oStepIdArray As New ArrayList

            Try
                MyBase.CreateConnection()

                sSQL = "delete from WorkflowTrigger where Entity=? "
                oCmd1 = oDataProvider.CreateCommand(sSQL, oConnection)
                oDataProvider.AddParameter(oCmd1, "@Entity", DbType.String, sEntity)
                oCmd1.ExecuteNonQuery()
                oCmd1.Parameters.Clear()
                oCmd1.Dispose()

                ' Open process instances are loaded with key information so that the command
                ' builder can supply the update oDA.Update uses to save Completed=1.
                sSQL = "select * from WorkflowProcessInstance where Entity=? and Completed=0"
                oCmd = oDataProvider.CreateCommand(sSQL, oConnection)
                oDataProvider.AddParameter(oCmd, "@Entity1", DbType.String, sEntity)
                oDA = oDataProvider.CreateDataAdapter(oCmd)
                oDA.MissingSchemaAction = MissingSchemaAction.AddWithKey
                oCmdBuilder = oDataProvider.CreateCommandBuilder(oDA)
                oDA.Fill(oDS)

                ' Open step instances of those processes are fetched once and then grouped per
                ' process in memory below.
                sSQL2 = "select ProcessStepInstanceId,WFProcessId from WorkflowProcessStepInstance where WFProcessId in ( select WFProcessId from WorkflowProcessInstance where Entity=? and Completed=0) and Completed=0"
                oCmd1 = oDataProvider.CreateCommand(sSQL2, oConnection)
                oDataProvider.AddParameter(oCmd1, "@Entity", DbType.String, sEntity)
                oDAStep = oDataProvider.CreateDataAdapter(oCmd1)
                oDAStep.Fill(oDSProcessStep)
                oCmd1.Parameters.Clear()
                oCmd1.Dispose()

                For Each oDRProcess In oDS.Tables(0).Rows
                    ' Picks this process's steps from the preloaded set; for example, process P1
                    ' with open steps S1 and S2 yields step ids S1 and S2 for the cancel log.
                    oDRStep = oDSProcessStep.Tables(0).Select(" WFProcessId='" & oDRProcess("WFProcessId").ToString & "'")
                    ' The id list is reused across processes, so it is cleared first.
                    oStepIdArray.Clear()
                    i = 0
                    For i = 0 To oDRStep.Length - 1
                        oStepIdArray.Add(oDRStep(i)(0).ToString())
                    Next
                    oPL.WFCreateSetCancelLog(sResourceId, oStepIdArray)
                    oPL.WFCreateSetCancelProcessDefLog(sResourceId, oDRProcess("WFProcessId").ToString())
                    ' Marks the row only in memory; oDA.Update writes it at the end.
                    oDRProcess("Completed") = 1
                Next

                ' This bulk update must run before oDA.Update. Its subquery selects processes
                ' still at Completed=0, so if the instances were saved as completed first, it
                ' would match none and leave the steps open.
                sSQL2 = "Update WorkflowProcessStepInstance SET Active = 0, Completed = 1, StepStatus = 'CAN', UpdatedBy = ?, UpdatedOn = GetDate() where WFProcessId in ( select WFProcessId from WorkflowProcessInstance where Entity=? and Completed=0) and Completed=0"
                oCmd1 = oDataProvider.CreateCommand(sSQL2, oConnection)
                oDataProvider.AddParameter(oCmd1, "@UpdatedBy", DbType.Guid, CommonServices.Utility.GetGUID(sResourceId))
                oDataProvider.AddParameter(oCmd1, "@Entity", DbType.String, sEntity)
                oCmd1.ExecuteNonQuery()

                ' Persists the Completed flags of the loaded process rows.
                oDA.Update(oDS)

            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                If oDSProcessStep IsNot Nothing Then
                    oDSProcessStep.Dispose()
                    oDSProcessStep = Nothing
                End If

                If oDS IsNot Nothing Then
                    oDS.Dispose()
                    oDS = Nothing
                End If

                If oCmd1 IsNot Nothing Then
                    oCmd1.Dispose()
                    oCmd1 = Nothing
                End If

                If TypeOf oDAStep Is IDisposable Then
                    CType(oDAStep, IDisposable).Dispose()
                    oDAStep = Nothing
                End If

                If oCmd IsNot Nothing Then
                    oCmd.Dispose()
                    oCmd = Nothing
                End If
                If oPL IsNot Nothing Then
                    oPL = Nothing
                End If
                ' Closes the connection opened by CreateConnection whether or not cancellation
                ' succeeded.
                MyBase.CloseConnection()
            End Try

        End Sub

        Private Sub InitializePageContents()

            Try
                Dim oRequest As HttpRequest = HttpContext.Current.Request

                ' Sets the locale from the browser's Accept-Language header, and its LangId later
                ' drives the localized entity names.
                oGlobal.CP_SetLocale(oRequest.ServerVariables("HTTP_ACCEPT_LANGUAGE"))

                If ConfigurationManager.AppSettings("CompanyProfile").ToUpper.Equals("ITD") Then
                    sITD = "1"
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message, ex.InnerException)
            End Try
        End Sub

#End Region

    End Class

End Namespace
