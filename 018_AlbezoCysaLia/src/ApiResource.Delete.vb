Imports Albezo.Base.BusinessBase
Imports Albezo.BusinessServices.Resource
Imports Albezo.CommonServices.BO
Imports Albezo.CommonServices.DataAccess
Imports Albezo.Base.UIBase

Partial Public Class ApiResource
    Inherits APIEntityBase
    Implements IResourceBase

#Region " Variables "
#End Region


#Region "Public Functions"
    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' This function deleted a Resource.
    ''' </summary>
    ''' <remarks>Note that this function is NOT exposed to the Web Service, so has to be hidden from the ICPresource</remarks>
    ''' **************************************************************************************************************************
    ''' An "id" variable needs to be exposed through this interface when it becomes exposed to the Web Service.
    ''' Be sure to remove the sId variable from the list.
    ''' ----------------------------------------------------------------------------
Public Overrides Function Delete(Optional ByVal sId As String = "") As Integer Implements IResourceBase.Delete

        ' Errors for this call are collected on a clone and copied back into mCPEx in the Finally
        ' block, after the logs are written.
        Dim oCPE As ApiException = mCPEx.Clone
        oCPE.SetSource(New System.Diagnostics.StackFrame)

        Dim iRetVal As Integer = -9
        Dim sAction As String = String.Empty
        Dim objLookup As ApiLookup

        Try
            _Action = CPObjectAction.Delete

            oCPE.SetLogs(CPLogLevelType.eMethodParameters, sId, "sId")

            InitializeGlobalContext()

            'validate parameter id
            If Not COMUtility.IsValidId(sId, False) Then
                iRetVal = -7
                oCPE.SetError(-7, "[sId(ResourceId)]", False, "")
                Exit Try
            End If

            ' Exists reports false when there is no connection, so the connection is checked first
            ' to keep that case from being reported as a missing resource.
            validateConnection()

            'validate (does the record exist)
            If Not Exists(sId) Then
                iRetVal = -10
                oCPE.SetError(-10, "The Resource does not exist.", False, "")
                Exit Try
            End If

            'instantiate the resource object
            _oResource = ResourceEntity.GetResource(New System.Guid(sId), False)

            'Can we unassign?
            iRetVal = CanUnassign(sId, Date.Today)
            ' Any nonzero code from CanUnassign is returned unchanged as the error code, and
            ' nothing is unassigned or deleted.
            If iRetVal <> 0 Then

                'Can't unassing
                oCPE.SetError(iRetVal, "Unable to unassign resource: " & sId, False, "")
                Exit Try

            End If

            'Unassign now
            sAction = _oResource.UnassignResource(sId, Today.Date)

            ' "-1" means unassigned and the delete continues. "111" returns 0 with only a warning
            ' and stops before the delete, so a 0 result does not by itself prove the resource was
            ' removed.
            Select Case sAction

                Case "-1"
                    iRetVal = 0
                    oCPE.SetLogs(CPLogLevelType.eInformation, "The Resource has been unassigned: " & _oResource.Name, "")

                Case "111"
                    iRetVal = 0
                    oCPE.SetWarnings("The Resource license files have been illegally modified: " & _oResource.Name)
                    Exit Try

                Case Else
                    iRetVal = -1237
                    oCPE.SetError(iRetVal, "The Resource could not be unassigned: " & sId, False, "")
                    Exit Try

            End Select

            'Delete now
            _oResource.Delete()

            ' If the object is not marked deleted, its broken rules blocked it, and each rule is
            ' written into the error text on its own line.
            If _oResource.IsDeleted Then
                'Save buiness object
                Try
                    _oResource.Save()
                    iRetVal = 0
                    oCPE.SetLogs(CPLogLevelType.eLeaveMethod, iRetVal, "Delete Resource successfully:")
                Catch ex As Exception
                    iRetVal = -1
                    oCPE.CopyError(ex, True)
                End Try
            Else
                iRetVal = -1

                Dim sb As New Text.StringBuilder()
                For Each brokenRule In _oResource.GetAllBrokenRules()
                    sb.AppendFormat("RuleName: {0} Description: {1}", brokenRule.RuleName, brokenRule.Description)
                    sb.AppendLine()
                Next

                oCPE.SetError(-1, sb.ToString, False, "")
            End If

            ' Custom fields are removed only after the save succeeds, and the DeleteUDF result
            ' becomes the return value.
            If iRetVal = 0 Then
                'Also remove UDFs
                objLookup = New ApiLookup
                objLookup.CPConnection = mCPCon
                iRetVal = objLookup.DeleteUDF(CPEntity.Resource, sId, mCPCon.AlbezoUserId)
            End If

            Return iRetVal

        Catch ex As Exception
            iRetVal = -1
            mCPEx.CopyError(ex, True)
        Finally

            'Write Logs
            mCPEx.WriteLogs(False)

            'Copy ex
            mCPEx.CopyError(oCPE, False)

            ' This is cleared on every path so the instance keeps no resource between calls.
            _oResource = Nothing

        End Try

        Return iRetVal

    End Function
''' ----------------------------------------------------------------------------
''' <summary>
''' Determine if a Resource exists.
''' </summary>
''' <param name="sId">The Resource ID.</param>
''' <remarks>Note that this function is NOT exposed to the Web Service, so has to be hidden from the ICPresource</remarks>
''' <example>Not exposed to the API / Webservice</example>
''' ----------------------------------------------------------------------------
    Public Overrides Function Exists(Optional ByVal sId As String = "") As Boolean Implements IResourceBase.Exists

        Dim oDB As DBAccess = Nothing
        Dim sSQL As String
        Dim lstParams As New ArrayList
        Dim boolRes As Boolean = False

        Try

            mCPEx.SetSource(New System.Diagnostics.StackFrame)

            If mCPCon.Connected Then
                oDB = New DBAccess(mCPCon.ConnectionString, "SqlClient")

                ' An invalid id returns False without querying the database.
                If Not COMUtility.IsValidId(sId, True) Then
                    sId = _NULLGUID
                    COMUtility.IsValidId(sId, True)
                Else

                    ' This counts only rows not flagged as deleted, so a soft-deleted resource is
                    ' reported as missing.
                    sSQL = "SELECT Count(*) " &
                            "FROM Resources WITH (NOLOCK) " &
                            "WHERE ResourceId = ? and deleted = 0"

                    lstParams.Add(New CPDBParameter("@ResourceId", DbType.Guid, New System.Guid(sId)))
                    oDB.ReleaseObjects()
                    oDB = New DBAccess(mCPCon.ConnectionString, "SqlClient")
                    If CInt(oDB.ExecuteScalar(sSQL, lstParams, CommandType.Text, 0)) > 0 Then boolRes = True Else boolRes = False
                End If

            Else
                ' Without a connection the result stays False and -25 is recorded.
                mCPEx.SetError(-25, "No connection to the database", True, "")
            End If

        Catch ex As Exception
            mCPEx.CopyError(ex, True)
        Finally

            'Write Logs
            mCPEx.WriteLogs(False)

            If Not oDB Is Nothing Then
                oDB.ReleaseObjects()
            End If

            lstParams = Nothing

        End Try
        Return boolRes
    End Function

#End Region

End Class
