Option Explicit On
Option Strict On
Imports System.Data
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Text
Imports System.Guid
Imports Albezo.CommonServices
Imports Albezo.CommonServices.DataAccess

Namespace Workflow
    ''' <summary>
    ''' Defines the reusable main class functions
    ''' </summary>
    Public Class FunctionLibrary


#Region "Public methods"
        ''' <summary>
        ''' verify that the user has permission to view a particular record
        ''' </summary>
        ''' <param name="oToken">The security token</param>
        ''' <param name="strResourceId">The resource whose security is being tested</param>
        ''' <param name="strEntityId">The record being accessed</param>
        ''' <param name="strEntityType">The table to which the record belongs</param>
        ''' <returns>true if the user has access to the record</returns>
        Public Function ViewAccessCheck(ByVal oToken As Core.SecurityToken, _
                                 ByVal strResourceId As String, _
                                 ByVal strEntityId As String, _
                                 ByVal strEntityType As String) As Boolean

            ' Only the three strings are validated; oToken is neither checked nor passed on, so
            ' access is decided only by the resource, entity and type.


            ' Or evaluates every operand, which is harmless here because each operand is only a
            ' null test.
            If ((strEntityId Is Nothing) _
                Or (strEntityType Is Nothing) _
                Or (strResourceId Is Nothing)) Then
                Throw New ArgumentException()
            End If

            Try
                ' Each call opens and releases its own DBAccess, so checks never share a reader or
                ' connection.
                Return WFViewAccessCheck(strResourceId, strEntityId, strEntityType)

            Catch e As System.Exception
                Throw e

            End Try
        End Function


        ''' <summary>
        ''' Get meta data column name
        ''' </summary>
        ''' <param name="strEntity">The entity</param>
        ''' <param name="strField">The field</param>
        ''' <returns>The metadata columnname</returns>
        Public Function GetMetaDataColumnName(ByVal oToken As Core.SecurityToken, ByVal strEntity As String, _
                           ByVal strField As String) As String

            ' Ensure the input variables are valid
            If oToken Is Nothing Or _
                (strEntity Is Nothing) Or _
               (strField Is Nothing) Then
                Throw New ArgumentException()
            End If

            Try
                Return WFGetMetaDataColumnName(strEntity, strField)

            Catch e As Exception
                Throw e
            End Try

        End Function

        ''' <summary>
        ''' strSql is run as plain command text with no parameter list, so the caller supplies the
        ''' complete statement.
        ''' </summary>
        Public Function GetDataSetFromSql(ByVal strSql As String) As DataSet

            Try
                Return WFGetDataSetFromSql(strSql)

            Catch e As Exception
                Throw e
            End Try

        End Function

        ''' <summary>
        ''' This procedure will return the entity name
        ''' </summary>
        ''' <param name="strEntityId">The Id for the entity</param>
        ''' <param name="strEntity">The EntityType</param>
        ''' <returns>The Entity name</returns>
        Public Function GetEntityName(ByVal oToken As Core.SecurityToken, ByVal strEntityId As String, _
                                        ByVal strEntity As String) As String


            ' Ensure the input variables are valid
            If oToken Is Nothing Or _
                (strEntityId Is Nothing) Or _
               (strEntity Is Nothing) Then
                Throw New ArgumentException()
            End If

            Try
                Return WFGetEntityName(strEntity, strEntityId)

            Catch e As Exception
                Throw e
            End Try

        End Function

        ''' <summary>
        ''' This function check either if Solutional Design & Record should visible to Client portal participant
        ''' </summary>        
        ''' <param name="strCode">Wf Shape code</param>        
        ''' <returns>Returns either SDR should shown to Client or not.</returns>
        Public Function ShowClientPortalParticipant(ByVal oToken As Core.SecurityToken, ByVal strCode As String) As Boolean
            ' No argument is validated here. When no matching shape exists, the result is False,
            ' not an error.

            Try
                Return WFClientPortalShowSDRParticipant(strCode)

            Catch e As Exception
                Throw e
            End Try
        End Function

#End Region

#Region "WF Functions"
        '''<summary>
        ''' As the name of the function implies, this function is meant to check the access level a user has given them on a given record.
        '''</summary>
        Private Function WFViewAccessCheck(ByVal strResourceId As String, _
                                           ByVal strEntityId As String, _
                                           ByVal strEntityType As String) As Boolean

            Dim dr As IDataReader = Nothing
            Dim strSQLStatement As String = String.Empty
            Dim oDBAccess As DBAccess = Nothing
            Dim alParameterList As New ArrayList
            Dim bAccessLevel As Boolean = False

            Try
                oDBAccess = New DBAccess
                ' The placeholders are filled in the order the parameters are added below, so that
                ' order must match the argument order of F_AccessCheck.
                strSQLStatement = "select dbo.F_AccessCheck(?,?,?,?)"

                ' New SqlGuid(String) throws a FormatException for a string that is not a GUID.
                ' The catch below wraps it like any database error.
                alParameterList.Add(New CPDBParameter("@ResourceId", DbType.Guid, New SqlTypes.SqlGuid(strResourceId).Value))
                alParameterList.Add(New CPDBParameter("@EntityId", DbType.Guid, New SqlTypes.SqlGuid(strEntityId).Value))
                alParameterList.Add(New CPDBParameter("@EntityType", DbType.String, strEntityType))
                ' The fourth argument is always 0 here, so callers cannot switch on the workgroup
                ' check through this method.
                alParameterList.Add(New CPDBParameter("@CheckWorkgroup", DbType.String, 0))
                ' With CloseConnection, closing the reader in Finally also closes its connection.
                dr = oDBAccess.ExecuteReader(strSQLStatement, alParameterList, CommandType.Text, CommandBehavior.CloseConnection, 0)
                alParameterList.Clear()

                ' If no row comes back, the result stays False, so access is denied by default.
                If dr.Read Then
                    bAccessLevel = dr.GetBoolean(0)
                End If

            Catch oException As System.Exception
                ' The original exception is kept as InnerException and its message is copied to
                ' the wrapper.
                Throw New Exception(oException.Message, oException)

            Finally
                If Not dr Is Nothing Then
                    If Not dr.IsClosed Then
                        dr.Close()
                    End If
                    dr.Dispose()
                    dr = Nothing
                End If
                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
                strSQLStatement = Nothing
            End Try

            Return bAccessLevel

        End Function

        '''<summary>
        ''' This function gets the ColumnName from the metadata table, given the entity and the field.  This is used to determine whether or not the workflow module can access the value within a column to update.
        '''</summary>
        Private Function WFGetMetaDataColumnName(ByVal strEntity As String, ByVal strField As String) As String

            Dim dr As IDataReader = Nothing
            Dim strSQLStatement As String = String.Empty
            Dim oDBAccess As DBAccess = Nothing
            Dim alParameterList As New ArrayList

            Try
                oDBAccess = New DBAccess
                ' Nothing orders the rows, so if several rows share an Entity and Field, the one
                ' returned is not defined.
                strSQLStatement = "select ColumnName from cpMetaData cmd where cmd.Entity=? and cmd.Field=?"

                alParameterList.Add(New CPDBParameter("@Entity", DbType.String, strEntity))
                alParameterList.Add(New CPDBParameter("@Field", DbType.String, strField))
                dr = oDBAccess.ExecuteReader(strSQLStatement, alParameterList, CommandType.Text, CommandBehavior.CloseConnection, 0)
                alParameterList.Clear()

                If dr.Read Then
                    ' Returning inside Try still runs Finally, so the value is read before the
                    ' reader is closed.
                    Return dr.GetString(0)
                Else
                    ' Nothing means there is no metadata row; callers must tell this apart from an
                    ' empty column name.
                    Return Nothing
                End If

            Catch oException As System.Exception
                Throw New Exception(oException.Message, oException)

            Finally
                If Not dr Is Nothing Then
                    If Not dr.IsClosed Then
                        dr.Close()
                    End If
                    dr.Dispose()
                    dr = Nothing
                End If
                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
                strSQLStatement = Nothing
            End Try

        End Function

        Private Function WFGetDataSetFromSql(ByVal strSql As String) As DataSet

            Dim oDataSet As New DataSet
            Dim oDBAccess As DBAccess = Nothing
            Dim oArrayList As New ArrayList

            Try
                oDBAccess = New DBAccess
                oDataSet = oDBAccess.ExecuteDataSet(strSql, Nothing, CommandType.Text, MissingSchemaAction.Add, 0)

            Catch e As Exception
                Throw New Exception(e.Message, e)

            Finally
                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
            End Try

            ' Copy hands back a new DataSet with the same schema and rows, independent of the one
            ' filled here.
            Return oDataSet.Copy

        End Function

        '''<summary>
        ''' This function will take an entity name and id and return the value to use as the header or subject of the task.
        '''</summary>
        Private Function WFGetEntityName(ByVal strEntity As String, ByVal strEntityId As String) As String

            Dim dr As IDataReader = Nothing
            Dim strSQLStatement As String = String.Empty
            Dim strLookUpStatement As String = ""
            Dim strDescription As String = ""
            Dim oDBAccess As DBAccess = Nothing
            Dim alParameterList As New ArrayList

            Try
                oDBAccess = New DBAccess
                ' This takes two steps: first the entity's stored lookup statement is read, then
                ' that statement is run for the record.
                strSQLStatement = "select LookupStatement from WorkflowEntity where Entity = ?"

                alParameterList.Add(New CPDBParameter("@Entity", DbType.String, strEntity))
                dr = oDBAccess.ExecuteReader(strSQLStatement, alParameterList, CommandType.Text, CommandBehavior.CloseConnection, 0)
                alParameterList.Clear()

                If dr.Read Then
                    strLookUpStatement = dr.GetString(0)
                End If

                ' The first reader must be closed before dr is reassigned, because Finally only
                ' sees the second reader.
                If Not dr Is Nothing Then
                    dr.Close()
                End If

                ' An unknown entity or an empty LookupStatement gives an empty string, never
                ' Nothing.
                If strLookUpStatement.Length > 0 Then
                    alParameterList.Add(New CPDBParameter("@EntityID", DbType.String, strEntityId))
                    ' The stored statement must end where one value can follow. For example,
                    ' "select Name from Account where AccountId =" becomes "select Name from
                    ' Account where AccountId = ? ".
                    dr = oDBAccess.ExecuteReader(strLookUpStatement & " ? ", alParameterList, CommandType.Text, CommandBehavior.CloseConnection, 0)
                    alParameterList.Clear()

                    If dr.Read Then
                        ' Only the first column of the first row is used.
                        strDescription = dr.GetString(0)
                    End If
                End If

            Catch oException As System.Exception
                Throw New Exception(oException.Message, oException)

            Finally
                If Not dr Is Nothing Then
                    If Not dr.IsClosed Then
                        dr.Close()
                    End If
                    dr.Dispose()
                    dr = Nothing
                End If
                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
                strSQLStatement = Nothing
            End Try

            Return strDescription

        End Function

        ''' <summary>
        ''' This function gets the state of the field [ShowClientPortalSDR] against workflow object.
        ''' </summary>
        ''' <param name="strCode">Wf Shape code</param>
        Private Function WFClientPortalShowSDRParticipant(ByVal strCode As String) As Boolean

            Dim strSQLStatement As String = String.Empty
            Dim oDBResult As Object = Nothing
            Dim oDBAccess As DBAccess = Nothing
            Dim alParameterList As New ArrayList
            Dim bClientPortalParticipant As Boolean = False

            Try
                oDBAccess = New DBAccess
                ' NOLOCK reads uncommitted rows, so a flag change still in an open transaction can
                ' already be seen. The flags are bit columns compared against binary literals.
                strSQLStatement = " select top 1 1 from WorkflowShapes  WITH (NOLOCK) where deleted = 0x0 and ShowClientPortalSDR = 0x1 and  Code = ? "

                alParameterList.Add(New CPDBParameter("@Code", DbType.String, strCode))
                oDBResult = oDBAccess.ExecuteScalar(strSQLStatement, alParameterList, CommandType.Text, 0)
                alParameterList.Clear()

                ' When no row matches, the scalar is Nothing and the answer stays False. A match
                ' yields 1, which CBool turns into True.
                If (oDBResult IsNot Nothing) Then
                    bClientPortalParticipant = CBool(oDBResult)
                End If

            Catch oException As System.Exception
                Throw New Exception(oException.Message, oException)

            Finally
                If Not oDBAccess Is Nothing Then
                    oDBAccess.ReleaseObjects()
                    oDBAccess = Nothing
                End If
                oDBResult = Nothing
            End Try

            Return bClientPortalParticipant

        End Function

#End Region


    End Class
End Namespace
