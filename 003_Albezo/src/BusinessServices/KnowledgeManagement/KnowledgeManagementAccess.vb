' Manages which resources and workgroups may edit or view a knowledge-management attachment by
' inserting, deleting and reading rows in the KMAllowEditTo and KMAvailableTo tables, and reads a
' server-wide flag from ServerSettings. Each public member forwards straight to a private
' counterpart. That counterpart opens its own DBAccess, builds parameterised SQL, runs it and
' disposes the connection, so the methods share no state and may be called in any order. Grantees
' are stored as a GUID plus a type code, 'RES' for a resource or 'WG' for a workgroup, and the
' read methods turn that code into a prefixed string key.
Imports System.Text
Imports Albezo.CommonServices.Utility
Imports Albezo.CommonServices.DataAccess
Namespace BusinessServices.KnowledgeManagement
Public Class KnowledgeManagementAccess
    Dim sEntity As String = String.Empty
    Dim sEntityID As String = String.Empty
    Dim sResourceId As String = String.Empty

    ''' <summary>
    ''' Chooses the type code written with each grant: resource becomes 'RES', and anything else,
    ''' including workgroup, becomes 'WG'.
    ''' </summary>
    Enum EntityType
        resource = 0
        workgroup = 1
    End Enum
    ''' <summary>
    ''' The public members add no checks of their own; argument handling, such as an empty resource
    ''' id meaning all grantees, lives in the private methods below.
    ''' </summary>
    Public Sub UpdateEditAccess(sAttachmentId As String, sResourceId As String, EntityType As EntityType)
        _UpdateEditAccess(sAttachmentId, sResourceId, EntityType)
    End Sub
    Public Sub RemoveEditAccess(sAttachmentId As String, Optional sResourceId As String = "")
        _RemoveEditAccess(sAttachmentId, sResourceId)
    End Sub

    Public Sub UpdateViewAccess(sAttachmentId As String, sResourceId As String, EntityType As EntityType)
        _UpdateViewAccess(sAttachmentId, sResourceId, EntityType)
    End Sub
    Public Sub RemoveViewAccess(sAttachmentId As String, Optional sResourceId As String = "")
        _RemoveViewAccess(sAttachmentId, sResourceId)
    End Sub

    Public Function GetResourceEditAccess(sAttachmentID As String) As DataSet
        Return _GetResourceEditAccess(sAttachmentID)
    End Function
    Public Function GetResourceViewAccess(sAttachmentId As String) As DataSet
        Return _GetResourceViewAccess(sAttachmentId)
    End Function
    Public Function IsKMWorkflowEnabled() As Boolean
        Return _IsKMWorkflowEnabled()
    End Function

#Region "PRIVATE FUNCTIONS"


    ''' <summary>
    ''' Adds one edit grant row without checking for an existing one, so whether a duplicate is
    ''' rejected or stored twice depends on the table's constraints. Both ids pass through GetGUID
    ''' before being bound as Guid parameters.
    ''' </summary>
    Private Sub _UpdateEditAccess(sAttachmentId As String, sResourceId As String, EntityType As EntityType)
        Dim db As New DBAccess
        Dim List As New ArrayList
        Dim sSql As String = String.Empty
        Try
            ' The three ? placeholders are matched by the parameters below in the order they are
            ' added, not by their names.
            sSql = "INSERT INTO KMAllowEditTo (AttachmentId, AllowEditTo, KMAllowEditToType) VALUES (?, ?, ?)"
            With List
                .Add(New CPDBParameter("@AttachmentID", DbType.Guid, GetGUID(sAttachmentId)))
                .Add(New CPDBParameter("@AllowEditTo", DbType.Guid, GetGUID(sResourceId)))
                If EntityType = EntityType.resource Then
                    .Add(New CPDBParameter("@KMAllowEditToType", DbType.String, "RES"))
                Else
                    .Add(New CPDBParameter("@KMAllowEditToType", DbType.String, "WG"))
                End If
            End With
            db.ExecuteNonQuery(sSql, List, System.Data.CommandType.Text)

        Catch ex As Exception
            ' Rethrows as a plain Exception with the same message and the original as
            ' InnerException, so callers must inspect InnerException to see the specific database
            ' error type.
            Throw New Exception(ex.Message(), ex)
        Finally
            ' Disposing in Finally releases the connection even when the GUID conversion or the
            ' insert throws.
            db.Dispose()
        End Try
    End Sub
    Private Sub _RemoveEditAccess(sAttachmentId As String, sResourceId As String)
        Dim db As New DBAccess
        Dim List As New ArrayList
        Dim sSql As String = String.Empty
        Try
            ' An empty resource id, which is the optional default, widens the delete to every edit
            ' grant on the attachment of either type. A Nothing id throws on .Length and surfaces
            ' as the wrapped exception.
            If sResourceId.Length > 0 Then
                sSql = "DELETE KMAllowEditTo WHERE AttachmentId = ? AND AllowEditTo = ?"
                With List
                    .Add(New CPDBParameter("@AttachmentID", DbType.Guid, GetGUID(sAttachmentId)))
                    .Add(New CPDBParameter("@AllowEditTo", DbType.Guid, GetGUID(sResourceId)))
                End With
            Else
                sSql = "DELETE KMAllowEditTo WHERE AttachmentId = ?"
                List.Add(New CPDBParameter("@AttachmentID", DbType.Guid, GetGUID(sAttachmentId)))
            End If

            db.ExecuteNonQuery(sSql, List, System.Data.CommandType.Text)
        Catch ex As Exception
            Throw New Exception(ex.Message(), ex)
        Finally
            db.Dispose()
        End Try
    End Sub


    ''' <summary>
    ''' Uses the same insert pattern as _UpdateEditAccess, but into KMAvailableTo. The parameter
    ''' names are reused from the edit version, and only their order ties them to AvailableTo and
    ''' KMAvailableToType.
    ''' </summary>
    Private Sub _UpdateViewAccess(sAttachmentId As String, sResourceId As String, EntityType As EntityType)
        Dim db As New DBAccess
        Dim List As New ArrayList
        Dim sSql As String = String.Empty
        Try
            sSql = "INSERT INTO KMAvailableTo (AttachmentId, AvailableTo, KMAvailableToType) VALUES (?, ?, ?)"
            With List
                .Add(New CPDBParameter("@AttachmentID", DbType.Guid, GetGUID(sAttachmentId)))
                .Add(New CPDBParameter("@AllowEditTo", DbType.Guid, GetGUID(sResourceId)))
                If EntityType = EntityType.resource Then
                    .Add(New CPDBParameter("@KMAllowEditToType", DbType.String, "RES"))
                Else
                    .Add(New CPDBParameter("@KMAllowEditToType", DbType.String, "WG"))
                End If
            End With
            db.ExecuteNonQuery(sSql, List, System.Data.CommandType.Text)

        Catch ex As Exception
            Throw New Exception(ex.Message(), ex)
        Finally
            db.Dispose()
        End Try
    End Sub
    Private Sub _RemoveViewAccess(sAttachmentId As String, sResourceId As String)
        Dim db As New DBAccess
        Dim List As New ArrayList
        Dim sSql As String = String.Empty
        Try
            ' Unlike the edit removal, both branches also limit the delete to 'RES' and 'WG' rows,
            ' so rows with any other type code on the attachment are left in place.
            If sResourceId.Length > 0 Then
                sSql = "DELETE KMAvailableTo WHERE AttachmentId = ? AND AvailableTo = ? and KMAvailableToType in('RES','WG') "
                With List
                    .Add(New CPDBParameter("@AttachmentID", DbType.Guid, GetGUID(sAttachmentId)))
                    .Add(New CPDBParameter("@AllowEditTo", DbType.Guid, GetGUID(sResourceId)))
                End With
            Else
                sSql = "DELETE KMAvailableTo WHERE AttachmentId = ? and KMAvailableToType in('RES','WG')"
                List.Add(New CPDBParameter("@AttachmentID", DbType.Guid, GetGUID(sAttachmentId)))
            End If
            db.ExecuteNonQuery(sSql, List, System.Data.CommandType.Text)
        Catch ex As Exception
            Throw New Exception(ex.Message(), ex)
        Finally
            db.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Returns every edit grant of an attachment with a display name, as the UNION of resource
    ''' grants joined to Resources and workgroup grants joined to Workgroup. A grant whose GUID
    ''' matches no row in its joined table is dropped by the inner join.
    ''' </summary>
    Private Function _GetResourceEditAccess(sAttachmentId As String) As DataSet
        Dim db As New DBAccess
        Dim List As New ArrayList
        Dim sSql As New StringBuilder
        Try
            ' Each half filters to one type code, so the CASE always takes the same branch within
            ' a half: the first half yields 'RES' plus the 36-character GUID text, the second
            ' 'WRG' plus it. A workgroup grant stored as 'WG' therefore comes back keyed with
            ' 'WRG'.
            sSql.Append("SELECT CASE  KMAllowEditToType WHEN 'RES' THEN 'RES' + CAST(km.AllowEditTo as varchar(36))  ")
            sSql.Append("ELSE 'WRG' + CAST(km.AllowEditTo as varchar(36)) END as AllowEditTo, ")
            sSql.Append("km.AttachmentId, r.Name ")
            sSql.Append("FROM KmAllowEditTo km WITH (NOLOCK) ")
            sSql.Append("INNER JOIN Resources r WITH (NOLOCK) ON r.ResourceId=km.AllowEditTo ")
            sSql.Append("WHERE  AttachmentID=? AND  km.KMAllowEditToType=? ")
            sSql.Append("UNION ")
            sSql.Append("SELECT CASE  KMAllowEditToType WHEN 'RES' THEN 'RES' + CAST(km.AllowEditTo as varchar(36)) ")
            ' UNION takes column names from the first SELECT, so this alias renames nothing; the
            ' result columns are AllowEditTo, AttachmentId and Name.
            sSql.Append("ELSE 'WRG' + CAST(km.AllowEditTo as varchar(36)) END as AttachmentId, ")
            sSql.Append("km.AttachmentId, w.Name ")
            sSql.Append("FROM KmAllowEditTo km WITH (NOLOCK) ")
            sSql.Append("INNER JOIN Workgroup w WITH (NOLOCK) ON w.WorkgroupID=km.AllowEditTo ")
            sSql.Append("WHERE  km.AttachmentID=?  AND km.KMAllowEditToType=? ")

            ' The attachment id is bound twice because each half of the UNION has its own
            ' placeholders. They are filled in order: the attachment and 'RES' for the first half,
            ' then the attachment and 'WG' for the second.
            With List
                .Add(New CPDBParameter("@AttachmentID", DbType.Guid, GetGUID(sAttachmentId)))
                .Add(New CPDBParameter("@EntityType", DbType.String, "RES"))

                .Add(New CPDBParameter("@AttachmentID2", DbType.Guid, GetGUID(sAttachmentId)))
                .Add(New CPDBParameter("@EntityType2", DbType.String, "WG"))
            End With

            Return db.ExecuteDataSet(sSql.ToString, List, CommandType.Text)
        Catch ex As Exception
            Throw New Exception(ex.Message(), ex)
        Finally
            db.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Has the same shape as _GetResourceEditAccess but reads KMAvailableTo, giving columns
    ''' AvailableTo, AttachmentID and Name. As there, UNION discards exact duplicate rows.
    ''' </summary>
    Private Function _GetResourceViewAccess(sAttachmentId As String) As DataSet
        Dim db As New DBAccess
        Dim List As New ArrayList
        Dim sSql As New StringBuilder
        Try
            sSql.Append("SELECT CASE  KMAvailableToType WHEN 'RES' THEN 'RES' + CAST(km.AvailableTo as varchar(36)) ")
            sSql.Append("ELSE 'WRG' + CAST(km.AvailableTo as varchar(36)) END AS AvailableTo,  ")
            sSql.Append("km.AttachmentID, r.Name ")
            sSql.Append("FROM KmAvailableTo km WITH (NOLOCK) ")
            sSql.Append("INNER JOIN Resources r WITH (NOLOCK) ON r.ResourceId=km.AvailableTo ")
            sSql.Append("WHERE km.AttachmentID=? AND km.KMAvailableToType=? ")

            sSql.Append("UNION ")
            sSql.Append("SELECT CASE  KMAvailableToType WHEN 'RES' THEN 'RES' + CAST(km.AvailableTo as varchar(36)) ")
            sSql.Append("ELSE 'WRG' + CAST(km.AvailableTo as varchar(36)) END AvailableTo, ")
            sSql.Append("km.AttachmentID, w.Name ")
            sSql.Append("FROM KmAvailableTo km WITH (NOLOCK) ")
            sSql.Append("INNER JOIN Workgroup w WITH (NOLOCK) ON w.WorkgroupId=km.AvailableTo ")
            sSql.Append("WHERE  km.AttachmentID=? and km.KMAvailableToType = ?")
            With List
                .Add(New CPDBParameter("@AttachmentID", DbType.Guid, GetGUID(sAttachmentId)))
                .Add(New CPDBParameter("@EntityType", DbType.String, "RES"))

                .Add(New CPDBParameter("@AttachmentID2", DbType.Guid, GetGUID(sAttachmentId)))
                .Add(New CPDBParameter("@EntityType2", DbType.String, "WG"))
            End With

            Return db.ExecuteDataSet(sSql.ToString, List, CommandType.Text)
        Catch ex As Exception
            Throw New Exception(ex.Message(), ex)
        Finally
            db.Dispose()
        End Try
    End Function

    Private Function _IsKMWorkflowEnabled() As Boolean
        Dim ssql As String = String.Empty
        Dim oresult As Object

        Try

            ssql = "SELECT RestrictKMAttachments FROM ServerSettings WITH (NOLOCK)"

            ' Using disposes the connection as soon as the scalar comes back, before the value is
            ' converted.
            Using oDB As New DBAccess
                oresult = oDB.ExecuteScalar(ssql, Nothing, CommandType.Text)
            End Using

            ' A Nothing result gives False. Otherwise CBool converts the value, so for a numeric
            ' column 0 gives False and any non-zero value gives True.
            If oresult Is Nothing Then
                Return False
            Else
                Return CBool(oresult)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try

    End Function


#End Region


End Class
End Namespace
