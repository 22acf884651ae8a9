' Adds and updates projects, each call inside one database transaction. AddProject and
' UpdateProject each open a DBAccess and check that miCpAction matches the operation. They copy
' the ids they were given into fields that the helpers read, then run a fixed sequence of steps
' that write the project and its related rows. Each step reports failure through the shared
' miReplyStatus field and usually a returned message. A failure throws, rolls back the transaction
' and passes the message back through strError. The helpers write through the caller's DBAccess,
' while the history and team lookups read through DBAccess objects of their own.
Imports System.Data
Imports System.Xml
Imports Albezo.Common.Calendaring
Imports Albezo.Common.Text
Imports Albezo.CommonServices
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices.Enumerations
Imports Albezo.Core.ConfigurationServices
Imports Albezo.CommonServices.Templating.Requests
Imports Albezo.GlobalSettings.BusinessServices
Imports Albezo.Core.Diagnostics
Imports Albezo.CommonServices.Security

Namespace Project

    Partial Public Class Project

        ''' <summary>
        ''' AddProject fills the customer and engagement ids from its arguments, and
        ''' CreateSubproject and UpdateCustomerHistory later read them back. The billing office and
        ''' request ids are only tested here. When either one holds Guid.Empty, AddProject skips the
        ''' step that depends on it.
        ''' </summary>
        Private msCustomerId, msEngagementId, msProjectBillingOfficeId, msRequestId As Guid
        ''' <summary>
        ''' Taxation defaults for the project. UpdateTaxation runs only when all four of its default
        ''' ids (code, code category, location and location group) are non-empty. If any one is
        ''' Guid.Empty, the taxation step is skipped.
        ''' </summary>
        Private moTaxation As CPTaxation
        ''' <summary>
        ''' Parent task assignment of a new project. When it is set, AddProject links the new
        ''' project as a subproject of that assignment and inherits the parent's managers.
        ''' </summary>
        Private msParentTaskAssignmentId As Guid

#Region "public Function"
        ''' <summary>
        ''' This merthod updates a Project that
        ''' already exists in the system.
        ''' </summary>
        ''' <param name="sProjectId">Project Id</param>
        ''' <param name="sUpdatedBy">UpdatedBy</param>
        ''' <param name="sSessionRequestId">Unique id for this Request</param>
        ''' <param name="strError">Error message in case of any failure</param>
        ''' <returns>True or False</returns>
        Public Function UpdateProject(ByVal sProjectId As Guid, ByVal sUpdatedBy As Guid, sSessionRequestId As String, ByRef strError As String, ByVal changeAllChildrenForStatusing As Boolean) As Boolean
            ' Holds the message of the most recent step. The Catch block prefers it over the
            ' exception text, so it must be empty unless a step actually failed.
            Dim strReturn As String = String.Empty
            Dim objDBAccess As DBAccess = Nothing
            UpdateProject = False
            Try
                ' A connection string longer than one character selects that string and provider.
                ' Anything shorter falls back to the DBAccess default connection.
                If msConnectionString.Length > 1 Then
                    objDBAccess = New DBAccess(msConnectionString, msProvider)
                Else
                    objDBAccess = New DBAccess()
                End If
                ' Runs before the mode check, on the same DBAccess whose transaction is committed
                ' or rolled back at the end of this method.
                ProcessTaskAssignmentStatusing(objDBAccess, sProjectId, changeAllChildrenForStatusing)

                ' UpdateProject only proceeds when the object was prepared for an update. Any
                ' other miCpAction value reports INVALID_Mode and rolls back.
                If miCpAction = CPAction.UpdateProject Then
                    msProjectId = sProjectId
                    ' The helpers take the acting resource from msCreatedBy, not from a parameter.
                    ' LockTasks and UpdateTaskBillableChangedDate, for example, pass it as
                    ' @ResourceId. So on update the updater is stored there before any step runs.
                    msCreatedBy = sUpdatedBy

                    strReturn = UpdateProjectValues(objDBAccess)
                    ' Every step follows the same contract. It sets miReplyStatus to a non-zero
                    ' value on failure, and the bare exception thrown here jumps to the Catch,
                    ' which rolls back and reports strReturn.
                    If miReplyStatus <> 0 Then
                        Throw New Exception
                    End If

                    ' Entity rows are rewritten only for the collections the caller supplied.
                    ' "MAN", "EDT", "VEW", "EXP" and "OBJ" select which collection
                    ' UpdateProjectEntities writes.
                    If Not ManagerId.Equals(Guid.Empty) Then
                        strReturn = UpdateProjectEntities("MAN", objDBAccess)
                        If miReplyStatus <> 0 Then
                            Throw New Exception
                        End If
                    End If

                    If Trim(Editors) <> String.Empty Then
                        strReturn = UpdateProjectEntities("EDT", objDBAccess)
                        If miReplyStatus <> 0 Then
                            Throw New Exception
                        End If
                    End If

                    If Trim(Viewers) <> String.Empty Then
                        strReturn = UpdateProjectEntities("VEW", objDBAccess)
                        If miReplyStatus <> 0 Then
                            Throw New Exception
                        End If
                    End If

                    ' Project user-defined fields are saved under "PRJ" and the resource request
                    ' fields under "RSQ". Either one is skipped when its XML is blank.
                    If Trim(msUDF) <> String.Empty Then
                        strReturn = UpdateUDF(objDBAccess, "PRJ", msUDF)
                        If miReplyStatus <> 0 Then
                            Throw New Exception
                        End If
                    End If

                    If Trim(msRRUDF) <> String.Empty Then
                        strReturn = UpdateUDF(objDBAccess, "RSQ", msRRUDF)
                        If miReplyStatus <> 0 Then
                            Throw New Exception
                        End If
                    End If

                    ' Runs on every update, whether or not UDF XML was supplied. It reports
                    ' failure by throwing rather than through miReplyStatus, so no status check
                    ' follows it.
                    UpdateUDFCalculationFields(sProjectId.ToString(), objDBAccess)

                    ' The team is saved when either the team XML or the qualification XML is
                    ' non-blank. The saver's return code is written straight into miReplyStatus,
                    ' so zero means success here too.
                    If Trim(msProjectTeam) <> String.Empty Or Trim(msQualification) <> String.Empty Then
                        Dim oProjectTeam As New Albezo.Project.ProjectTeam
                        oProjectTeam.ProjectTeamXml = msProjectTeam
                        oProjectTeam.QualificationXml = msQualification
                        miReplyStatus = oProjectTeam.SaveProjectTeam(sProjectId, sUpdatedBy, objDBAccess, sSessionRequestId)
                        If miReplyStatus <> 0 Then
                            Throw New Exception
                        End If
                    End If

                    If Trim(ExpenseResource) <> String.Empty Then
                        strReturn = UpdateProjectEntities("EXP", objDBAccess)
                        If miReplyStatus <> 0 Then
                            Throw New Exception
                        End If
                    End If

                    ' Billing office and status are updated on every update. The False argument
                    ' here differs from the True that AddProject passes for the same helpers.
                    strReturn = UpdateProjectBillingOfficeId(False, objDBAccess)
                    If miReplyStatus <> 0 Then
                        Throw New Exception
                    End If

                    strReturn = UpdateProjectStatus(False, objDBAccess)
                    If miReplyStatus <> 0 Then
                        Throw New Exception
                    End If

                    If LockedTasks = True Then
                        strReturn = LockTasks(objDBAccess)
                        If miReplyStatus <> 0 Then
                            Throw New Exception
                        End If
                    End If

                    If TaskBillableChangedDate = True Then
                        strReturn = UpdateTaskBillableChangedDate(objDBAccess)
                        If miReplyStatus <> 0 Then
                            Throw New Exception
                        End If
                    End If

                    ' The four default ids are combined with a non-short-circuit And, so every one
                    ' of them is read before the decision is made.
                    If moTaxation.DefaultCode.Equals(Guid.Empty) = False _
                           And moTaxation.DefaultCodeCategory.Equals(Guid.Empty) = False _
                           And moTaxation.DefaultLocation.Equals(Guid.Empty) = False _
                           And moTaxation.DefaultLocationGroup.Equals(Guid.Empty) = False Then
                        strReturn = UpdateTaxation(False, objDBAccess)
                        If miReplyStatus <> 0 Then
                            Throw New Exception
                        End If
                    End If

                    If Not mIgnoreProduct Then
                        ' Product association reports success as 1 rather than through
                        ' miReplyStatus. Any other result aborts the update.
                        If (SaveProductAssociate(msProjectId, msAssociateProducts, objDBAccess) <> 1) Then
                            Throw New Exception
                        End If
                    End If

                    If Trim(Objectives) <> String.Empty Then
                        strReturn = UpdateProjectEntities("OBJ", objDBAccess)
                        If miReplyStatus <> 0 Then
                            Throw New Exception
                        End If
                    End If

                    ' The four optional flag updates at the end each run only when the matching
                    ' mbUpdate field is set. Each one takes the updater id explicitly.
                    If mbUpdateDisplaySubProject Then
                        strReturn = UpdateDisplaySubProjects(objDBAccess, sUpdatedBy)
                        If (miReplyStatus <> 0) Then
                            Throw New Exception()
                        End If
                    End If

                    If mbUpdateIncludePlanned Then
                        strReturn = UpdateProjectIncludePlanned(objDBAccess, sUpdatedBy)
                        If (miReplyStatus <> 0) Then
                            Throw New Exception()
                        End If
                    End If

                    If mbUpdateAllowSBLWOUppTSK Then
                        strReturn = UpdateProjectAllowSBLWOUppTSK(objDBAccess, sUpdatedBy)
                        If (miReplyStatus <> 0) Then
                            Throw New Exception()
                        End If
                    End If

                    If mbUpdateInheritManager Then
                        strReturn = UpdateInheritManagers(objDBAccess, sUpdatedBy)
                        If (miReplyStatus <> 0) Then
                            Throw New Exception()
                        End If
                    End If
                Else
                    strReturn = INVALID_Mode
                    Throw New Exception
                End If
                ' The commit happens only after every step above has succeeded. Any throw skips it
                ' and leads to the rollback in the Catch.
                objDBAccess.CommitTran()
                UpdateProject = True
            Catch ex As Exception
                ' The rollback is wrapped in its own Try so that a failing rollback cannot hide
                ' the original error. That includes the case where objDBAccess is still Nothing
                ' because construction failed.
                Try
                    objDBAccess.RollbackTran()
                Catch ex1 As Exception
                    ' No action required.
                End Try
                ' Example: if UpdateCustomerHistory-style helpers return "LockTasks --> timeout",
                ' that text becomes strError. A bare exception with strReturn empty yields
                ' "UpdateProject --> " followed by the exception message instead.
                If strReturn.Equals(String.Empty) = False Then
                    strError = strReturn
                Else
                    strError = "UpdateProject --> " + ex.Message.ToString
                End If
                Return False
            Finally
                ' Runs on both success and failure, so the DBAccess objects are released exactly
                ' once per call.
                If Not (objDBAccess Is Nothing) Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try
        End Function

        ''' <summary>
        ''' This function will set a new ProjectTeamId on all project team entries
        ''' that are not updates and have no valid id, and links the qualification to it.
        ''' </summary>
        Private Sub setProjectTeamXml(ByRef sProjectTeamXml As String, ByRef sQualificationXML As String)

            ' Both documents exist even when their input string is empty. In that case LoadXml is
            ' skipped, nothing matches the XPath queries, and the Nothing checks below always
            ' pass.
            Dim xmlProjectTeam As XmlDocument = New XmlDocument()
            Dim xmlProjectTeamNodes As XmlNodeList

            Dim xmlQualification As XmlDocument = New XmlDocument()
            Dim xmlQualificationNode As XmlNode

            Dim xpstrPath As String = String.Empty
            Dim strNewProjectTeamId As String = String.Empty
            Dim strOldProjectTeamId As String = String.Empty

            Dim xpath As String = String.Empty
            If sProjectTeamXml <> "" Then
                xmlProjectTeam.LoadXml(sProjectTeamXml)
            End If
            If sQualificationXML <> "" Then
                xmlQualification.LoadXml(sQualificationXML)
            End If

            If (Not xmlProjectTeam Is Nothing) Then

                ' Only team entries whose iUpdate element is '0' are considered, so entries that
                ' already exist are not touched.
                xpath = "//ProjectTeam[iUpdate = '0']"
                xmlProjectTeamNodes = xmlProjectTeam.SelectNodes(xpath)
                If xmlProjectTeamNodes.Count > 0 Then
                    Dim iCounter As Integer

                    For iCounter = 0 To xmlProjectTeamNodes.Count - 1
                        strOldProjectTeamId = xmlProjectTeamNodes.Item(iCounter).SelectSingleNode("ProjectTeamId").InnerText
                        ' A complete Guid string is at least 36 characters. For example, "0" (1
                        ' character) is replaced by a freshly generated lowercase Guid, while a
                        ' 36-character or braced 38-character id is kept.
                        If (strOldProjectTeamId.Length < 36) Then 'GroupId is Guid.Empty then
                            strNewProjectTeamId = Guid.NewGuid.ToString()
                            xmlProjectTeamNodes.Item(iCounter).SelectSingleNode("ProjectTeamId").InnerText = strNewProjectTeamId
                        Else
                            ' strNewProjectTeamId ends holding the id of the last matched entry.
                            ' That is the only id the qualification link below can receive.
                            strNewProjectTeamId = strOldProjectTeamId
                        End If
                    Next

                    If (Not xmlQualification Is Nothing) Then
                        ' Only the first ProjectedResource carrying the placeholder ID is found,
                        ' and it is pointed at the last team id from the loop.
                        xpath = "//ProjectedResource [@ID = '{00000000-0000-0000-0000-000000000000}']"
                        xmlQualificationNode = xmlQualification.SelectSingleNode(xpath)
                        If (Not xmlQualificationNode Is Nothing) Then
                            xmlQualificationNode.Attributes("ID").Value = strNewProjectTeamId
                        End If
                    End If
                End If

                ' Both strings are passed ByRef, so the caller's XML is replaced with the
                ' rewritten documents.
                sProjectTeamXml = xmlProjectTeam.OuterXml
                If (Not xmlQualification Is Nothing) Then
                    sQualificationXML = xmlQualification.OuterXml
                End If
            End If
        End Sub

        ''' <summary>
        ''' This merthod adds a new Project
        ''' to the system.
        ''' </summary>
        ''' <param name="sCustomerId">Customer Id</param>
        ''' <param name="sEngagementId">Engagement Id</param>
        ''' <param name="sProjectId">Project Id</param>
        ''' <param name="sCreatedBy">Created By</param>
        ''' <param name="sSessionRequestId"> Unique ID for Session</param>
        ''' <param name="sLangId">Language Id</param>
        ''' <param name="sCodeId">Code Id</param>
        ''' <param name="strError">Error message in case of any failure</param>
        ''' <returns>True or False</returns>
        Public Function AddProject(ByVal sCustomerId As Guid, ByVal sEngagementId As Guid, ByVal sProjectId As Guid, _
                    ByVal sCreatedBy As Guid, ByVal sSessionRequestId As String, ByVal sLangId As String, ByVal sCodeId As String, ByRef strError As String) As Boolean ' + End of W-008964 ' W-010722 ' W-024125 ' TFS 12239

            Dim strReturn As String = String.Empty
            Dim objDBAccess As DBAccess = Nothing
            AddProject = False

            Try
                ' Connection selection matches UpdateProject. A string longer than one character
                ' is used with msProvider; otherwise the default DBAccess is used.
                If msConnectionString.Length > 1 Then
                    objDBAccess = New DBAccess(msConnectionString, msProvider)
                Else
                    objDBAccess = New DBAccess()
                End If

                ' AddProject proceeds only when miCpAction is CreateProject. Otherwise it reports
                ' INVALID_Mode, rolls back and returns False.
                If miCpAction = CPAction.CreateProject Then
                    msProjectId = sProjectId
                    msEngagementId = sEngagementId
                    msCustomerId = sCustomerId
                    msCreatedBy = sCreatedBy
                    ' The project row is inserted first, because every later step writes rows
                    ' keyed on msProjectId. The fields above must be set before this call, because
                    ' the helpers read them instead of taking parameters.
                    strReturn = InsertProject(objDBAccess)
                    If miReplyStatus <> 0 Then
                        Throw New Exception
                    End If

                    If Not ManagerId.Equals(Guid.Empty) Then
                        strReturn = UpdateProjectEntities("MAN", objDBAccess)
                        If miReplyStatus <> 0 Then
                            Throw New Exception
                        End If
                    End If

                    ' A history entry is attempted on every add. The helper itself decides from
                    ' the server settings whether anything is written.
                    strReturn = UpdateCustomerHistory(sLangId, sCodeId, objDBAccess)    ' W-010722
                    If miReplyStatus <> 0 Then
                        Throw New Exception
                    End If

                    If Trim(Editors) <> String.Empty Then
                        strReturn = UpdateProjectEntities("EDT", objDBAccess)
                        If miReplyStatus <> 0 Then
                            Throw New Exception
                        End If
                    End If

                    If Trim(Viewers) <> String.Empty Then
                        strReturn = UpdateProjectEntities("VEW", objDBAccess)
                        If miReplyStatus <> 0 Then
                            Throw New Exception
                        End If
                    End If

                    If moTaxation.DefaultCode.Equals(Guid.Empty) = False _
                       And moTaxation.DefaultCodeCategory.Equals(Guid.Empty) = False _
                       And moTaxation.DefaultLocation.Equals(Guid.Empty) = False _
                       And moTaxation.DefaultLocationGroup.Equals(Guid.Empty) = False Then
                        ' True marks the taxation write as part of creation, unlike the False
                        ' passed by UpdateProject.
                        strReturn = UpdateTaxation(True, objDBAccess)
                        If miReplyStatus <> 0 Then
                            Throw New Exception
                        End If
                    End If

                    If Not mIgnoreProduct Then
                        If (SaveProductAssociate(msProjectId, msAssociateProducts, objDBAccess) <> 1) Then
                            Throw New Exception
                        End If
                    End If

                    If Trim(msUDF) <> String.Empty Then
                        ' New UDF XML refers to the not-yet-known project through a placeholder
                        ' id. The placeholder is replaced with the new id, upper-cased and in
                        ' braces, before saving. The replacement is also written back into msUDF.
                        msUDF = msUDF.Replace("{00000000-0000-0000-0000-000000000000}", "{" + sProjectId.ToString().ToUpper() + "}")
                        strReturn = UpdateUDF(objDBAccess, "PRJ", msUDF)
                        If miReplyStatus <> 0 Then
                            Throw New Exception
                        End If
                    End If

                    If Trim(msRRUDF) <> String.Empty Then
                        msRRUDF = msRRUDF.Replace("{00000000-0000-0000-0000-000000000000}", "{" + sProjectId.ToString().ToUpper() + "}")
                        strReturn = UpdateUDF(objDBAccess, "RSQ", msRRUDF)
                        If miReplyStatus <> 0 Then
                            Throw New Exception
                        End If
                    End If

                    ' As in UpdateProject, failures here surface as exceptions and go straight to
                    ' the Catch.
                    UpdateUDFCalculationFields(sProjectId.ToString(), objDBAccess)

                    If Trim(msProjectTeam) <> String.Empty Or Trim(msQualification) <> String.Empty Then
                        Dim oProjectTeam As New Albezo.Project.ProjectTeam
                        oProjectTeam.ProjectTeamXml = msProjectTeam
                        oProjectTeam.QualificationXml = msQualification
                        ' On add, the team is saved with msCreatedBy, which was just set from
                        ' sCreatedBy.
                        miReplyStatus = oProjectTeam.SaveProjectTeam(sProjectId, msCreatedBy, objDBAccess, sSessionRequestId)
                        If miReplyStatus <> 0 Then
                            Throw New Exception
                        End If
                    End If

                    ' A request entity is written only when a request id was set on the object.
                    If Not msRequestId.Equals(Guid.Empty) Then
                        strReturn = AddRequestEntity(objDBAccess)
                        If miReplyStatus <> 0 Then
                            Throw New Exception
                        End If
                    End If

                    If Trim(ExpenseResource) <> String.Empty Then
                        strReturn = UpdateProjectEntities("EXP", objDBAccess)
                        If miReplyStatus <> 0 Then
                            Throw New Exception
                        End If
                    End If

                    ' Unlike UpdateProject, the billing office is written only when one was
                    ' supplied.
                    If Not msProjectBillingOfficeId.Equals(Guid.Empty) Then
                        strReturn = UpdateProjectBillingOfficeId(True, objDBAccess)
                        If miReplyStatus <> 0 Then
                            Throw New Exception
                        End If
                    End If

                    If Trim(Objectives) <> String.Empty Then
                        strReturn = UpdateProjectEntities("OBJ", objDBAccess)
                        If miReplyStatus <> 0 Then
                            Throw New Exception
                        End If
                    End If

                    If Not msParentTaskAssignmentId.Equals(Guid.Empty) Then
                        ' CreateSubproject throws on failure instead of setting miReplyStatus. Its
                        ' returned string is immediately overwritten, so the status check below
                        ' covers only InheritProjectManagers.
                        strReturn = CreateSubproject(objDBAccess)  ' W-010722
                        strReturn = InheritProjectManagers(sCreatedBy, objDBAccess)
                        If miReplyStatus <> 0 Then
                            Throw New Exception()
                        End If
                    End If

                    ' The commit sits inside the mode branch, so only a fully successful create is
                    ' committed.
                    objDBAccess.CommitTran()
                    AddProject = True
                Else
                    strReturn = INVALID_Mode
                    Throw New Exception
                End If

            Catch ex As Exception
                ' Failure handling matches UpdateProject. The rollback error is ignored, and the
                ' step message is preferred over the exception text.
                Try
                    objDBAccess.RollbackTran()
                Catch ex1 As Exception
                    ' No action required.
                End Try
                If strReturn.Equals(String.Empty) = False Then
                    strError = strReturn
                Else
                    strError = "AddProject --> " + ex.Message.ToString
                End If
                Return False
            Finally
                If Not (objDBAccess Is Nothing) Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
            End Try
        End Function
#End Region 'End Of Function

#Region "internal Functions"

        ''' <summary>
        ''' Returns the ordinal of the named column as a Short. It returns -1 when the reader has no
        ''' such column, because GetOrdinal throws and the Catch handles it. It also returns -1 when
        ''' the column is DBNull in the current row, so the reader must already be positioned on a
        ''' row.
        ''' </summary>
        Private Function GetColumnPosition(ByRef oReader As IDataReader, ByVal sColumnName As String) As Short

            Try
                GetColumnPosition = CShort(oReader.GetOrdinal(sColumnName))
                If IsDBNull(oReader.Item(GetColumnPosition)) Then
                    GetColumnPosition = -1
                End If

            Catch ex As Exception
                GetColumnPosition = -1
            End Try

        End Function

        ''' <summary>
        ''' Get the Value to insert/update
        ''' </summary>
        ''' <param name="sColumnName">Database Column Name</param>
        ''' <param name="Value">GUID</param>
        ''' <returns>Returns GUID or DBNull</returns>
        Private Function GetCPValue(ByVal sColumnName As String, ByVal Value As Guid) As Object
            ' Empty Guids become DBNull so that optional foreign keys are stored as NULL. The two
            ' column names, compared case-insensitively, are exempt. For example, ("ManagerId",
            ' Guid.Empty) gives DBNull, while ("CostCenterId", Guid.Empty) gives Guid.Empty
            ' itself.
            If sColumnName.ToLower() <> "workperformedfor" And sColumnName.ToLower() <> "costcenterid" Then
                If Value.Equals(Guid.Empty) Then
                    Return DBNull.Value
                Else
                    Return Value
                End If
            Else
                Return Value
            End If
        End Function

        ''' <summary>
        ''' Records a column's value, type and name in oHashProject. The first value stored for a
        ''' column wins, and later calls for the same column are silently ignored.
        ''' </summary>
        Private Sub SetProjectProperty(ByVal ColumnName As String, ByVal DataType As DbType, ByVal Value As Object)

            Dim oCPStructure As New CPStructure
            If oHashProject.ContainsKey(ColumnName) = False Then
                oCPStructure.CPColumnName = ColumnName
                oCPStructure.CPDataType = DataType
                oCPStructure.CPValue = Value
                oHashProject.Add(ColumnName, oCPStructure)
            End If
        End Sub

        ''' <summary>
        ''' Returns the stored value, or Nothing when the column was never set. A column that was
        ''' explicitly set to Nothing looks the same to the caller.
        ''' </summary>
        Private Function GetProjectProperty(ByVal ColumnName As String) As Object
            If oHashProject.ContainsKey(ColumnName) Then
                Return CType(oHashProject(ColumnName), CPStructure).CPValue
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Recalculates formula-based user-defined fields for a project inside the caller's
        ''' transaction. Any failure is rethrown with a "Project.UpdateUDFCalculationFields -&gt;"
        ''' prefix.
        ''' </summary>
        Private Sub UpdateUDFCalculationFields(ByVal sEntityId As String, ByRef oDbAccess As DBAccess)
            Dim al As ArrayList = New ArrayList

            Try

                'Need to do two calls here one is to validate and another to do the calculate.
                al.Add(New CPDBParameter("@sEntity", DbType.String, "PROJECT"))
                al.Add(New CPDBParameter("@sBillingOfficeId", DbType.Guid, Guid.Empty))
                ' The validation call covers the PROJECT entity as a whole. Its parameters are
                ' cleared afterwards so that the calculation call below can build its own list.
                oDbAccess.ExecuteWithTran("ValidateFormulas", al, CommandType.StoredProcedure, miCommandTimeout)
                al.Clear()

                al.Add(New CPDBParameter("@sEntity", DbType.String, "PROJECT"))
                al.Add(New CPDBParameter("@sEntityId", DbType.String, sEntityId))
                al.Add(New CPDBParameter("@sBillingOfficeId", DbType.Guid, Guid.Empty))
                ' The calculation is limited to the given entity id. Both calls pass Guid.Empty as
                ' the billing office.
                oDbAccess.ExecuteWithTran("UpdateUDFCalculationField", al, CommandType.StoredProcedure, miCommandTimeout)


            Catch ex As Exception
                Throw New Exception("Project.UpdateUDFCalculationFields -> " + ex.Message)
            Finally
                If Not al Is Nothing Then
                    al = Nothing
                End If
            End Try
        End Sub

        ''' <summary>
        ''' This checks whether project team exists for the project or not.
        ''' </summary>
        ''' <param name="sProjectId">Project Id</param>
        ''' <returns>True or False</returns>
        Private Function HasProjectTeam(ByVal sProjectId As String, ByRef strError As String) As Boolean
            ' Uses its own default-connection DBAccess, outside any transaction the caller may
            ' hold. WITH (NOLOCK) reads without waiting on shared locks.
            Dim objDBAccess As New DBAccess
            Dim al As New ArrayList
            Dim dr As IDataReader = Nothing
            Dim sSql As String = String.Empty

            strError = String.Empty
            Try
                ' Succeeds only when the project exists, is not deleted, and belongs to an
                ' engagement that allows project resource requests.
                sSql = "SELECT TOP 1 EngagementId FROM Engagement WITH (NOLOCK) WHERE EngagementId = (SELECT EngagementId FROM Project  WITH (NOLOCK) WHERE ProjectId = ? AND Deleted = 0) AND AllowPrjResourceRequest = 1"
                al.Add(New CPDBParameter("@ProjectId", DbType.Guid, New Guid(sProjectId)))
                ' A malformed sProjectId makes the Guid constructor throw. That lands in the
                ' Catch, which returns False with strError set.
                dr = objDBAccess.ExecuteReader(sSql, al, CommandType.Text, CommandBehavior.CloseConnection, 0)
                If dr.Read Then
                    dr.Close()
                    sSql = "SELECT Top 1 ProjectTeamId FROM ProjectTeam  WITH (NOLOCK) WHERE ProjectId = ? AND Deleted = 0"
                    ' Reuses the same parameter list, so the single ? is bound to the same project
                    ' id. The method returns True only when both queries find a row.
                    dr = objDBAccess.ExecuteReader(sSql, al, CommandType.Text, CommandBehavior.CloseConnection, 0)
                    If dr.Read Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            Catch ex As Exception
                strError = "HasProjectTeam --> " + ex.Message.ToString
                Return False
            Finally
                ' Releases the reader and the DBAccess on every path, including the early Return
                ' statements inside the Try.
                If (Not (dr Is Nothing)) Then
                    If dr.IsClosed = False Then
                        dr.Close()
                    End If
                    dr.Dispose()
                    dr = Nothing
                End If
                If Not objDBAccess Is Nothing Then
                    objDBAccess.ReleaseObjects()
                    objDBAccess = Nothing
                End If
                al = Nothing
            End Try
        End Function

        ''' <summary>
        ''' This function will insert the values in CustomerHistory table
        ''' on addition of new project. This function is used in AddProject function
        ''' of BusinessServices Project class
        ''' </summary>
        ''' <param name="sLangId">Language Id</param>
        ''' <param name="sCodeId">Code Id</param>
        ''' <param name="oDbAccess">DB Access Object</param>
        ''' <returns>Error message in case of any failure, otherwise empty</returns>
        Private Function UpdateCustomerHistory(ByVal sLangId As String, ByVal sCodeId As String, ByRef oDbAccess As DBAccess) As String 'W-010722
            ' Returns an empty string when it succeeds or when tracking is off. On failure it
            ' returns the message and sets miReplyStatus to -1, so AddProject aborts.
            Dim strSqlStatement As String = String.Empty
            Dim objDictionaryCommand As New Hashtable
            Dim moOGlobalization As Albezo.CommonServices.Globalization
            Dim sTranProjectText As String = String.Empty
            Dim sTranAdded As String = String.Empty
            Dim drGeneric As IDataReader = Nothing
            Dim strSql As String = String.Empty
            Dim sTranName As String = String.Empty
            Dim sTrace As String = String.Empty
            Dim strError As String = String.Empty
            Dim moDBAccess As DBAccess = Nothing
            Dim al As New ArrayList

            Try
                If msConnectionString.Length > 0 Then
                    ' Here a connection string of any non-zero length selects it. The DBAccess
                    ' below requires more than one character.
                    moOGlobalization = New Albezo.CommonServices.Globalization(msProvider, msConnectionString, miCommandTimeout)
                Else
                    moOGlobalization = New Albezo.CommonServices.Globalization
                End If

                If (Me.msConnectionString.Length > 1) Then
                    moDBAccess = New DBAccess(msConnectionString, msProvider)
                Else
                    moDBAccess = New DBAccess()
                End If

                ' Fetches two localized strings by key for the given language and code, and uses
                ' them as labels in the trace text.
                objDictionaryCommand = moOGlobalization.GetStrings(sLangId, sCodeId, New String() {"64466", "91968"})
                sTranAdded = CStr(objDictionaryCommand.Item("64466"))
                sTranProjectText = CStr(objDictionaryCommand.Item("91968"))

                strSql = "SELECT *  FROM ServerSettings  WITH (NOLOCK) WHERE  CustomerHistoryTracking=1"

                ' Reads through the separate moDBAccess, not the caller's transaction. History is
                ' written only when some ServerSettings row has CustomerHistoryTracking set to 1.
                drGeneric = moDBAccess.ExecuteReader(strSql, Nothing, CommandType.Text, CommandBehavior.CloseConnection, miCommandTimeout)

                If drGeneric.Read Then
                    drGeneric.Close()
                    strSql = "SELECT Name FROM Resources  WITH (NOLOCK) where ResourceId = ? AND Deleted = 0"
                    al.Add(New CPDBParameter("@ResourceId", DbType.Guid, msCreatedBy))
                    drGeneric = moDBAccess.ExecuteReader(strSql, al, CommandType.Text, CommandBehavior.CloseConnection, miCommandTimeout)
                    al.Clear()
                    If drGeneric.Read Then
                        ' The trace joins the project label, the project Name, the second label
                        ' and the creator's resource name with "|" separators. If the creator is
                        ' not found or is deleted, sTrace stays empty but the history row is still
                        ' inserted.
                        sTrace = sTranProjectText & "|2||" & Me.Name & "|1||" + sTranAdded + "|2||" + drGeneric.GetString(0) ' W-010722 WI4923 - BSL-4089
                    End If

                    drGeneric.Close()
                    drGeneric.Dispose()
                    drGeneric = Nothing
                    ' The lookup connection is released before the insert, which must go through
                    ' the caller's oDbAccess so that it is committed or rolled back with the
                    ' project.
                    moDBAccess.ReleaseObjects()

                    ' The ? placeholders are positional, so the parameters below must be added in
                    ' column order. HistoryId comes from newId() in SQL and Filter is fixed at 0.
                    strSql = "Insert INTO CustomerHistory (CustomerId, HistoryId, ReferenceId, CustomerHistoryType, Filter, Trace,Comments, CreatedBy) VALUES (?,newId(),?,?,0,?,?,?)"
                    al.Add(New CPDBParameter("@CustomerId", DbType.Guid, msCustomerId))
                    al.Add(New CPDBParameter("@ReferenceId", DbType.Guid, msProjectId))
                    al.Add(New CPDBParameter("@CustomerHistoryType", DbType.String, "Project"))
                    al.Add(New CPDBParameter("@Trace", DbType.String, sTrace))
                    al.Add(New CPDBParameter("@Comments", DbType.String, ""))
                    al.Add(New CPDBParameter("@CreatedBy", DbType.Guid, msCreatedBy))
                    oDbAccess.ExecuteWithTran(strSql, al, CommandType.Text, miCommandTimeout)  ' W-010722
                End If
            Catch ex As Exception
                UpdateCustomerHistory = "UpdateCustomerHistory --> " + ex.Message.ToString
                miReplyStatus = -1
                strError = UpdateCustomerHistory
            Finally
                If Not drGeneric Is Nothing Then
                    drGeneric.Close()
                    drGeneric.Dispose()
                    drGeneric = Nothing
                End If
                If Not moDBAccess Is Nothing Then
                    moDBAccess.ReleaseObjects()
                    moDBAccess = Nothing
                End If
                al = Nothing
                moOGlobalization = Nothing
            End Try
            Return strError
        End Function

        Private Function RemoveProject(ByRef strError As String, ByRef oDbAccess As DBAccess) As Integer
            Dim al As New ArrayList
            Dim objHash As Hashtable
            Dim bResult As Short = -1
            strError = String.Empty

            Try
                al.Add(New CPDBParameter("@projectid", DbType.Guid, msProjectId))
                al.Add(New CPDBParameter("@resourceid", DbType.Guid, msCreatedBy))
                al.Add(New CPDBParameter("@deleted", DbType.Int16, -1, ParameterDirection.Output))
                objHash = oDbAccess.ExecuteSPWithOutputValue("DeleteProject", al, CommandType.StoredProcedure, miCommandTimeout)
                ' A missing or DBNull output value would make this conversion throw, which also
                ' ends in the -1 result.
                bResult = Convert.ToInt16(objHash("@deleted"))
            Catch ex As Exception
                strError = "RemoveProject --> " + ex.Message.ToString
                miReplyStatus = -1
                bResult = -1
            Finally
                al = Nothing
            End Try
            Return bResult
        End Function

        ''' <summary>
        ''' Lock all tasks.
        ''' </summary>
        ''' <param name="oDbAccess">DB Access Object</param>
        ''' <returns>Error message in case of any failure, otherwise empty</returns>
        Private Function LockTasks(ByRef oDbAccess As DBAccess) As String
            Dim al As New ArrayList

            LockTasks = String.Empty
            Try
                al.Add(New CPDBParameter("@locked", DbType.Boolean, True))
                al.Add(New CPDBParameter("@ResourceId", DbType.Guid, msCreatedBy))
                al.Add(New CPDBParameter("@ProjectId", DbType.Guid, msProjectId))
                ' Locks every task of msProjectId through SetLockAllTask inside the caller's
                ' transaction. On failure it returns the message and sets miReplyStatus to -1.
                oDbAccess.ExecuteWithTran("SetLockAllTask", al, CommandType.StoredProcedure, miCommandTimeout)

            Catch ex As Exception
                LockTasks = "LockTasks --> " + ex.Message.ToString
                miReplyStatus = -1
            Finally
                al = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Runs RollBackTaskBillableStatus for the project, with msCreatedBy as the acting
        ''' resource. It returns an empty string on success, or the message with miReplyStatus set
        ''' to -1.
        ''' </summary>
        Private Function UpdateTaskBillableChangedDate(ByRef oDbAccess As DBAccess) As String
            Dim objErrXMLDom As String = String.Empty
            Dim al As New ArrayList
            Try
                al.Add(New CPDBParameter("@ProjectId", DbType.Guid, msProjectId))
                al.Add(New CPDBParameter("@ResourceId", DbType.Guid, msCreatedBy))
                oDbAccess.ExecuteWithTran("RollBackTaskBillableStatus", al, CommandType.StoredProcedure, miCommandTimeout)
            Catch ex As Exception
                objErrXMLDom = "UpdateTaskBillableChangedDate --> " + ex.Message.ToString
                miReplyStatus = -1
            Finally
                al = Nothing
            End Try
            Return objErrXMLDom
        End Function

        ''' <summary>
        ''' Records the new project as a subproject of its parent task assignment. The parent's
        ''' ProjectId and TaskId are copied from the TaskAssignment row within the caller's
        ''' transaction.
        ''' </summary>
        Private Function CreateSubproject(ByRef oDbAccess As DBAccess) As String
            Dim sSql As String = String.Empty
            Dim strReturn As String = String.Empty
            Dim al As New ArrayList
            Try
                sSql = "INSERT INTO SubProject (CustomerId, EngagementId, ProjectId, TaskId, SubProjectId, TaskAssignmentId) " &
                        " SELECT ?, ?, ta.ProjectId, ta.TaskId, ? , ? FROM TaskAssignment ta  WITH (NOLOCK) WHERE TaskAssignmentId=?"
                al.Add(New CPDBParameter("@CustomerId", DbType.Guid, msCustomerId))
                al.Add(New CPDBParameter("@EngagementId", DbType.Guid, msEngagementId))
                al.Add(New CPDBParameter("@SubProjectId", DbType.Guid, msProjectId))
                ' The ? markers bind by position. The parent assignment id is added twice: once
                ' for the TaskAssignmentId column and once for the WHERE filter.
                al.Add(New CPDBParameter("@TaskAssignmentId", DbType.Guid, msParentTaskAssignmentId))
                al.Add(New CPDBParameter("@TaskAssignmentId1", DbType.Guid, msParentTaskAssignmentId))
                oDbAccess.ExecuteWithTran(sSql, al, CommandType.Text, miCommandTimeout)  ' W-010722
            Catch ex As Exception
                strReturn = "CreateSubproject --> " + ex.Message.ToString
                ' Failures are rethrown rather than returned, so whenever this method does return,
                ' the returned string is empty.
                Throw New Exception("Project.CreateSubproject -> " + ex.Message)
            Finally
                al = Nothing
            End Try
            Return strReturn
        End Function

#End Region

    End Class
End Namespace
