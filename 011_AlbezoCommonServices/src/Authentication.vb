''' <summary>
''' Added to the build: the Windows sign-on look-ups that Albezo.Core's ServiceBase calls for the
''' portal (GetAccountStatus, ValidateUser); no class of that name was in the files. Both read the
''' SQLLogin row of a login joined to its non-deleted resource, through DBAccess (the SQLSettings
''' connection).
''' </summary>
Public Class Authentication

    ''' <summary>
    ''' 0 (NoError) when exactly one non-deleted resource has the login, RecordNotFound when none
    ''' has, MoreThanOneRecord when several have. bNTLogin picks the Windows login column, else the
    ''' SQL login column.
    ''' </summary>
    Public Function GetAccountStatus(ByVal bNTLogin As Boolean, ByVal sLoginId As String) As Integer
        If sLoginId Is Nothing OrElse sLoginId.Trim.Length = 0 Then
            Throw New ArgumentNullException("sLoginId", "Value cannot be null")
        End If

        Dim arrParams As New ArrayList
        Dim sSQL As New System.Text.StringBuilder(200)
        sSQL.Append(" SELECT	COUNT(*) ")
        sSQL.Append(" FROM	SQLLogin SL WITH (NOLOCK) ")
        sSQL.Append(" 		INNER JOIN Resources R WITH (NOLOCK) ON R.ResourceId = SL.ResourceId AND R.Deleted = 0 ")
        If bNTLogin Then
            sSQL.Append(" WHERE	SL.NTLoginId = @LoginId ")
        Else
            sSQL.Append(" WHERE	SL.LoginId = @LoginId ")
        End If

        Using DBA As New DataAccess.DBAccess
            arrParams.Add(New DataAccess.CPDBParameter("@LoginId", DbType.String, sLoginId.Trim))
            Select Case CInt(DBA.ExecuteScalar(sSQL.ToString, arrParams, CommandType.Text))
                Case 0
                    Return Enumerations.CPErrorType.RecordNotFound
                Case 1
                    Return Enumerations.CPErrorType.NoError
                Case Else
                    Return Enumerations.CPErrorType.MoreThanOneRecord
            End Select
        End Using
    End Function

    ''' <summary>
    ''' The resource id (braced, upper case) of the non-deleted resource with this Windows login,
    ''' or an empty string when there is none.
    ''' </summary>
    Public Function ValidateUser(ByVal sNTLoginId As String) As String
        If sNTLoginId Is Nothing OrElse sNTLoginId.Trim.Length = 0 Then
            Throw New ArgumentNullException("sNTLoginId", "Value cannot be null")
        End If

        Dim arrParams As New ArrayList
        Dim sSQL As New System.Text.StringBuilder(200)
        sSQL.Append(" SELECT	TOP 1 SL.ResourceId ")
        sSQL.Append(" FROM	SQLLogin SL WITH (NOLOCK) ")
        sSQL.Append(" 		INNER JOIN Resources R WITH (NOLOCK) ON R.ResourceId = SL.ResourceId AND R.Deleted = 0 ")
        sSQL.Append(" WHERE	SL.NTLoginId = @NTLoginId ")

        Using DBA As New DataAccess.DBAccess
            arrParams.Add(New DataAccess.CPDBParameter("@NTLoginId", DbType.String, sNTLoginId.Trim))
            Return DataAccess.DBAccess.GetCPGuid(DBA.ExecuteScalar(sSQL.ToString, arrParams, CommandType.Text))
        End Using
    End Function

End Class
