' Runs the database work of the Project class: private helpers push one project's settings down to
' the other projects whose OBS contains its id, and public checks ask the database whether a
' project has sub-projects or whether a resource can reach a customer or engagement. The helpers
' read the new setting as a CPStructure from oHashProject under one of the key constants. They run
' on a DBAccess the caller passes in, so several can share the caller's transaction. They report
' failure by returning a message prefixed with their own name and setting miReplyStatus to -1. The
' public checks each open and release their own DBAccess, returning False and filling strError
' when anything throws.
Imports Albezo.CommonServices.DataAccess
Imports System.Web.HttpRequest
Imports Albezo.CommonServices
Imports Albezo.CommonServices.Extensions
Imports Albezo.CommonServices.Fields
Imports Albezo.CommonServices.MemCache
Imports Albezo.CommonServices.Enumerations

Namespace Project

    Partial Public Class Project

        ''' <summary>
        ''' Keys into oHashProject; each names the column whose pending value the matching helper
        ''' below cascades.
        ''' </summary>
        Private Const P_IncludePlannedInRollup As String = "IncludePlannedInRollup"
        Private Const P_InheritProjectManager As String = "InheritProjectManager"
        Private Const P_AllowSBLWOUppTSK As String = "AllowSBLWOUppTSK"

        ''' <summary>
        ''' Numbered actions a caller can request on a project; the fixed integer values let them be
        ''' passed or stored as plain numbers.
        ''' </summary>
        Public Enum CPAction As Integer
            GetProjectValues = 0
            CreateProject = 1
            UpdateProject = 2
            DeleteProject = 3
        End Enum

        ''' <summary>
        ''' One pending column change: its name, the DbType to bind it with, and the value, as
        ''' stored in oHashProject.
        ''' </summary>
        Public Structure CPStructure
            Public CPColumnName As String
            Public CPDataType As DbType
            Public CPValue As Object
        End Structure

        Public Structure CPTaxation
            Public XMLTaxation As String
            Public AllNonProjLoc As Boolean
            Public AllExpLocOver As Boolean
            Public LocationChanged As Boolean
            Public CodeChanged As Boolean
            Public AllLocation As Short
            Public AllCode As Short
            Public DefaultLocationGroup As Guid
            Public DefaultLocation As Guid
            Public DefaultCodeCategory As Guid
            Public DefaultCode As Guid
        End Structure

        ''' <summary>
        ''' Copies this project's IncludePlannedInRollup value to every non-deleted project whose
        ''' OBS text contains this project's id, then re-stamps the matching tasks; returns an empty
        ''' string on success or the error text.
        ''' </summary>
        Private Function UpdateProjectIncludePlanned(ByRef oDbAccess As DBAccess, _
                                                 ByVal sUpdatedBy As Guid) As String

            UpdateProjectIncludePlanned = String.Empty

            Dim sParam As New ArrayList
            Dim udtIncludePlanned As CPStructure
            Dim sSql_For_IncludePlanned As String = String.Empty

            Try
                ' Throws if the key is missing, because DirectCast cannot unbox Nothing to a
                ' structure; the Catch then turns that into the error return.
                udtIncludePlanned = DirectCast(oHashProject(P_IncludePlannedInRollup), CPStructure)


                '-- Updated Child Project
                sSql_For_IncludePlanned = "UPDATE Project SET IncludePlannedInRollup = ?, UpdatedOn = ?, UpdatedBy = ? " & _
                  " WHERE ProjectId IN " & _
                  " (SELECT ProjectId FROM Project  WITH (NOLOCK) WHERE OBS LIKE '%' + ? + '%' " & _
                  " AND ProjectId != ? AND Deleted = 0)"

                ' The placeholders are unnamed, so parameters bind by the order they are added;
                ' the five Adds must follow the five ? marks, and the id is passed twice, once as
                ' LIKE text and once as a Guid to exclude this project itself.
                sParam.Add(New CPDBParameter("@IncludePlannedIn", DbType.Boolean, udtIncludePlanned.CPValue))
                sParam.Add(New CPDBParameter("@UpdatedOn", DbType.DateTime, Now))
                sParam.Add(New CPDBParameter("@Updatedby", DbType.Guid, sUpdatedBy))
                sParam.Add(New CPDBParameter("@OBS", DbType.String, msProjectId.ToString))
                sParam.Add(New CPDBParameter("@ProjectId", DbType.Guid, msProjectId))

                oDbAccess.ExecuteWithTran(sSql_For_IncludePlanned, sParam, CommandType.Text, miCommandTimeout)

                ' The parameter list is reused, so it must be emptied before the two parameters of
                ' the second statement are added.
                sParam.Clear()
                ' Only stamps UpdatedOn (server time here, unlike the client Now above) and
                ' UpdatedBy on tasks that have a SubProject row; there is no ProjectId exclusion,
                ' so this project's own tasks also match if its OBS contains its id.
                sSql_For_IncludePlanned = "UPDATE Tasks SET UpdatedOn = GETDATE(), UpdatedBy = ? " & _
                    "WHERE TaskId  IN" & _
                "(SELECT T.TaskId FROM Tasks T  WITH (NOLOCK)" & _
                " INNER JOIN Project P   WITH (NOLOCK) ON T.ProjectId = P.ProjectId AND P.Deleted =0 " & _
                " AND P.OBS Like '%' + ? + '%'  " & _
                " INNER JOIN SubProject SP  WITH (NOLOCK) ON T.TaskId = SP.TaskId) "

                sParam.Add(New CPDBParameter("@Updatedby", DbType.Guid, sUpdatedBy))
                sParam.Add(New CPDBParameter("@OBS", DbType.String, msProjectId.ToString))
                oDbAccess.ExecuteWithTran(sSql_For_IncludePlanned, sParam, CommandType.Text, miCommandTimeout)

            Catch ex As Exception
                UpdateProjectIncludePlanned = "UpdateProjectIncludePlanned --> " & ex.Message.ToString
                miReplyStatus = -1
            Finally
                sParam = Nothing
            End Try

        End Function

        ''' <summary>
        ''' Same cascade as UpdateProjectIncludePlanned, for the AllowSBLWOUppTSK column, with no
        ''' task update afterwards.
        ''' </summary>
        Private Function UpdateProjectAllowSBLWOUppTSK(ByRef oDbAccess As DBAccess, _
                                                 ByVal sUpdatedBy As Guid) As String

            UpdateProjectAllowSBLWOUppTSK = String.Empty

            Dim sParam As New ArrayList
            Dim udtAllowSBLWOUppTSK As CPStructure
            Dim sSql_For_AllowSBLWOUppTSK As String = String.Empty

            Try
                udtAllowSBLWOUppTSK = DirectCast(oHashProject(P_AllowSBLWOUppTSK), CPStructure)

                '-- Updated Child Projects
                sSql_For_AllowSBLWOUppTSK = "UPDATE Project SET AllowSBLWOUppTSK = ?, UpdatedOn = ?, UpdatedBy = ? " & _
                  " WHERE ProjectId IN " & _
                  " (SELECT ProjectId FROM Project  WITH (NOLOCK) WHERE OBS LIKE '%' + ? + '%' " & _
                  " AND ProjectId != ? AND Deleted = 0)"

                sParam.Add(New CPDBParameter("@AllowSBLWOUppTSK", DbType.Boolean, udtAllowSBLWOUppTSK.CPValue))
                sParam.Add(New CPDBParameter("@UpdatedOn", DbType.DateTime, Now))
                sParam.Add(New CPDBParameter("@Updatedby", DbType.Guid, sUpdatedBy))
                ' Curly braces are stripped from the id text before it is used as the LIKE
                ' pattern; for example, {0A1B…} becomes 0A1B…, so it matches an OBS that stores
                ' the id without braces.
                sParam.Add(New CPDBParameter("@OBS", DbType.String, Replace(Replace(msProjectId.ToString, "{", ""), "}", "")))
                sParam.Add(New CPDBParameter("@ProjectId", DbType.Guid, msProjectId))

                oDbAccess.ExecuteSPWithTranWithOutputValue(sSql_For_AllowSBLWOUppTSK, sParam, CommandType.Text, miCommandTimeout)

            Catch ex As Exception
                UpdateProjectAllowSBLWOUppTSK = "UpdateProjectAllowSBLWOUppTSK --> " & ex.Message.ToString
                miReplyStatus = -1
            Finally
                sParam = Nothing
            End Try

        End Function

        ''' <summary>
        ''' Runs the InheritProjectManagers stored procedure for this project, with sCreatedBy as
        ''' the acting resource; only the procedure decides what is copied.
        ''' </summary>
        Private Function InheritProjectManagers(ByVal sCreatedBy As Guid, ByRef oDbAccess As DBAccess) As String

            InheritProjectManagers = String.Empty

            Dim sParam As New ArrayList

            Try

                sParam.Add(New CPDBParameter("@ProjectId", DbType.Guid, msProjectId))
                sParam.Add(New CPDBParameter("@ResourceId", DbType.Guid, sCreatedBy))

                'Call Stored Procedure
                oDbAccess.ExecuteWithTran("InheritProjectManagers", sParam, CommandType.StoredProcedure, miCommandTimeout)

            Catch ex As Exception
                InheritProjectManagers = "InheritProjectManagers --> " & ex.Message.ToString
                miReplyStatus = -1
            Finally
                sParam = Nothing
            End Try

        End Function

        ''' <summary>
        ''' Sends the InheritProjectManager setting for this project to the
        ''' UpdateSubProjectInheritance procedure, with sUpdatedBy as the acting resource.
        ''' </summary>
        Private Function UpdateInheritManagers(ByRef oDbAccess As DBAccess, ByVal sUpdatedBy As Guid) As String

            UpdateInheritManagers = String.Empty

            Dim sParam As New ArrayList
            Dim udtIncludePlanned As CPStructure

            Try
                udtIncludePlanned = DirectCast(oHashProject(P_InheritProjectManager), CPStructure)


                sParam.Add(New CPDBParameter("@ResourceId", DbType.Guid, sUpdatedBy))
                sParam.Add(New CPDBParameter("@ProjectId", DbType.Guid, msProjectId))
                sParam.Add(New CPDBParameter("@InheritManagers", DbType.Boolean, udtIncludePlanned.CPValue))
                ' The old manager is passed only when one is set; with ManagerId = Guid.Empty the
                ' procedure is called with three parameters, not four.
                If Not ManagerId.Equals(Guid.Empty) Then
                    sParam.Add(New CPDBParameter("@OldManagerId", DbType.Guid, ManagerId))
                End If

                'Call Stored Procedure
                oDbAccess.ExecuteWithTran("UpdateSubProjectInheritance", sParam, CommandType.StoredProcedure, miCommandTimeout)

            Catch ex As Exception
                UpdateInheritManagers = "UpdateInheritManagers --> " & ex.Message.ToString
                miReplyStatus = -1
            Finally
                sParam = Nothing
            End Try

        End Function

        ''' <summary>
        ''' Returns True when at least one SubProject row points at sProjectId; a malformed or
        ''' missing id makes New Guid throw, giving False with strError filled.
        ''' </summary>
        Public Function HasSubProject(ByVal sProjectId As String, ByRef strError As String) As Boolean

            Dim oDbAccess As DBAccess = Nothing
            Dim sParam As New ArrayList
            Dim oDataReader As IDataReader = Nothing
            Dim sSql As String = String.Empty

            HasSubProject = False
            strError = String.Empty

            Try

                sSql = "SELECT TOP 1 SubProjectId FROM SubProject  WITH (NOLOCK) " & _
                    " WHERE ProjectId = ? "

                ' A connection string longer than one character selects that connection and
                ' provider; otherwise the DBAccess default constructor is used.
                If msConnectionString.Length > 1 Then
                    oDbAccess = New DBAccess(msConnectionString, msProvider)
                Else
                    oDbAccess = New DBAccess
                End If

                sParam.Add(New CPDBParameter("@ProjectId", DbType.Guid, New Guid(sProjectId)))

                ' CloseConnection ties the connection to the reader, so closing the reader in
                ' Finally also closes the connection.
                oDataReader = oDbAccess.ExecuteReader(sSql, sParam, CommandType.Text, CommandBehavior.CloseConnection, miCommandTimeout)
                ' TOP 1 is enough, since only the presence of a row matters.
                If oDataReader.Read = True Then
                    HasSubProject = True
                End If

            Catch ex As Exception
                strError = "HasSubProject --> " & ex.Message.ToString
            Finally

                ' Runs on success and failure alike; the reader is closed before the DBAccess
                ' objects are released.
                If oDataReader IsNot Nothing Then
                    oDataReader.Close()
                    oDataReader.Dispose()
                    oDataReader = Nothing
                End If

                If oDbAccess IsNot Nothing Then
                    oDbAccess.ReleaseObjects()
                    oDbAccess = Nothing
                End If

                sParam = Nothing

            End Try

        End Function

        ''' <summary>
        ''' Asks the database function F_AccessCheckCustomer, with a fixed third argument of 0,
        ''' whether sResourceId may access sCustomerId; with no row returned or an error, the result
        ''' stays False.
        ''' </summary>
        Public Function HasCustomerAccess(ByVal sResourceId As String, _
                                     ByVal sCustomerId As String, _
                                     ByRef strError As String) As Boolean

            Dim oDbAccess As DBAccess = Nothing
            Dim sParam As New ArrayList
            Dim oDataReader As IDataReader = Nothing
            Dim sSql As String = String.Empty

            HasCustomerAccess = False
            strError = String.Empty

            Try

                sSql = "SELECT dbo.F_AccessCheckCustomer(?,?,0) "

                If msConnectionString.Length > 1 Then
                    oDbAccess = New DBAccess(msConnectionString, msProvider)
                Else
                    oDbAccess = New DBAccess
                End If

                sParam.Add(New CPDBParameter("@ResId", DbType.Guid, New Guid(sResourceId)))
                sParam.Add(New CPDBParameter("@CustomerId", DbType.Guid, New Guid(sCustomerId)))

                oDataReader = oDbAccess.ExecuteReader(sSql, sParam, CommandType.Text, CommandBehavior.CloseConnection, miCommandTimeout)
                If oDataReader.Read = True Then
                    ' The first column of the single row is tested for truth; a non-zero or True
                    ' value grants access.
                    If oDataReader.GetValue(0) Then
                        HasCustomerAccess = True
                    Else
                        HasCustomerAccess = False
                    End If
                End If

            Catch ex As Exception
                strError = "HasCustomerAccess --> " & ex.Message.ToString
            Finally

                If oDataReader IsNot Nothing Then
                    oDataReader.Close()
                    oDataReader.Dispose()
                    oDataReader = Nothing
                End If

                If oDbAccess IsNot Nothing Then
                    oDbAccess.ReleaseObjects()
                    oDbAccess = Nothing
                End If

                sParam = Nothing

            End Try

        End Function

        ''' <summary>
        ''' Same check as HasCustomerAccess, using F_AccessCheckEngagement for sEngagementId.
        ''' </summary>
        Public Function HasEngagementAccess(ByVal sResourceId As String, _
                                     ByVal sEngagementId As String, _
                                     ByRef strError As String) As Boolean

            Dim oDbAccess As DBAccess = Nothing
            Dim sParam As New ArrayList
            Dim oDataReader As IDataReader = Nothing
            Dim sSql As String = String.Empty

            HasEngagementAccess = False
            strError = String.Empty

            Try

                sSql = "SELECT dbo.F_AccessCheckEngagement(?,?,0) "

                If msConnectionString.Length > 1 Then
                    oDbAccess = New DBAccess(msConnectionString, msProvider)
                Else
                    oDbAccess = New DBAccess
                End If

                sParam.Add(New CPDBParameter("@ResId", DbType.Guid, New Guid(sResourceId)))
                sParam.Add(New CPDBParameter("@EngagementId", DbType.Guid, New Guid(sEngagementId)))

                oDataReader = oDbAccess.ExecuteReader(sSql, sParam, CommandType.Text, CommandBehavior.CloseConnection, miCommandTimeout)
                If oDataReader.Read = True Then
                    ' As in HasCustomerAccess, the function's first column decides the result.
                    If oDataReader.GetValue(0) Then
                        HasEngagementAccess = True
                    Else
                        HasEngagementAccess = False
                    End If
                End If

            Catch ex As Exception
                strError = "HasEngagementAccess --> " & ex.Message.ToString
            Finally

                If oDataReader IsNot Nothing Then
                    oDataReader.Close()
                    oDataReader.Dispose()
                    oDataReader = Nothing
                End If

                If oDbAccess IsNot Nothing Then
                    oDbAccess.ReleaseObjects()
                    oDbAccess = Nothing
                End If

                sParam = Nothing

            End Try

        End Function

    End Class

End Namespace
