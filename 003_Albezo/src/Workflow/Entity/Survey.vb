' Looks up survey data for a workflow process step instance through the DBAccess layer.
' GetEmailList returns the survey's recipient addresses with any names that can be matched, and
' isSurveyType checks whether the step's type code marks it as a survey. Each public method
' delegates to a private one that opens its own DBAccess, runs one parameterized query and
' releases the DBAccess in a Finally block. The public fields are read on every call, so set them
' before calling.
Imports System.Data
Imports Albezo.CommonServices.DataAccess

Namespace Workflow.Entity
Public Class Survey

#Region "Public Members Variables"
    ''' <summary>
    ''' Leaving this empty makes the private methods use the parameterless DBAccess constructor.
    ''' Otherwise this value and sProviderString are passed to DBAccess, and iCommandTimeOut goes to
    ''' each query.
    ''' </summary>
    Public sConnString As String = String.Empty
    Public sProviderString As String = "SqlClient"
    Public iCommandTimeOut As Integer = 30I
#End Region

    ''' <summary>
    ''' Only the step ID reaches the query. Any failure is rethrown as a plain Exception with the
    ''' same message and the original as its inner exception.
    ''' </summary>
    Public Function GetEmailList(ByVal oToken As Albezo.Core.SecurityToken, ByVal sProcessStepInstanceID As String) As DataTable

        Try
            Return _GetEmailList(sProcessStepInstanceID)
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try

    End Function

    Public Function isSurveyType(ByVal oToken As Albezo.Core.SecurityToken, ByVal sProcessStepInstanceID As String) As Boolean

        Try
            Return _isSurveyType(sProcessStepInstanceID)
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try

    End Function

    Private Function _GetEmailList(ByVal sProcessStepInstanceID As String) As DataTable

        Dim SqlString As String
        Dim dsEmailList As New DataSet
        Dim dtEmailList As New DataTable

        Dim oDBAccess As DBAccess = Nothing
        Dim objParameters As New ArrayList

        Try

            If String.Compare(Me.sConnString, String.Empty) = 0 Then
                oDBAccess = New DBAccess
            Else
                oDBAccess = New DBAccess(Me.sConnString, Me.sProviderString)
            End If

            ' The left join keeps survey addresses that have no match, with a NULL Name. An
            ' address found under two different names in resources or contacts yields two rows.
            ' UNION and DISTINCT remove exact duplicates.
            SqlString = "SELECT DISTINCT S.EmailAddress, N.Name From SurveyEmailList S " &
                                        " LEFT OUTER JOIN ( SELECT r.Name, ra.EmailAddress Email FROM Resources R INNER JOIN ResourceAddress RA ON R.ResourceID=RA.ResourceId WHERE ra.EmailAddress<>''" &
                                        " UNION SELECT c.Name, c.Email1 Email FROM Contact C WHERE c.Email1<>''" &
                                        " UNION SELECT c.Name, c.Email2 Email FROM Contact C WHERE c.Email2<>''" &
                                        " UNION SELECT c.Name, c.Email3 Email FROM Contact C WHERE c.Email3<>'' )" &
                                        " N ON S.EmailAddress = N.Email" &
                                        " WHERE  WFProcessStepInstanceId=? " &
                                        "ORDER BY s.EmailAddress"

            ' New Guid throws before any query runs if the ID is not a valid GUID string, and that
            ' error is wrapped by the Catch below.
            objParameters.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@WFProcessStepInstanceId", DbType.Guid, New Guid(sProcessStepInstanceID)))
            dsEmailList = oDBAccess.ExecuteDataSet(SqlString, objParameters, CommandType.Text, MissingSchemaAction.Add, iCommandTimeOut)
            objParameters.Clear()
            ' Only the first result table is returned, with the columns EmailAddress and Name.
            dtEmailList = dsEmailList.Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message, ex)

        Finally

            ' The DataSet and the DBAccess are released even when the query fails.
            If Not dsEmailList Is Nothing Then
                dsEmailList.Dispose()
                dsEmailList = Nothing
            End If
            If Not oDBAccess Is Nothing Then
                oDBAccess.ReleaseObjects()
                oDBAccess = Nothing
            End If

        End Try

        Return dtEmailList

    End Function

    Private Function _isSurveyType(ByVal sProcessStepInstanceID As String) As Boolean

        Dim objReader As IDataReader = Nothing
        Dim oDBAccess As DBAccess = Nothing
        Dim SqlString As String
        Dim objParameters As New ArrayList
        Dim bReturnValue As Boolean = False

        Try

            If String.Compare(Me.sConnString, String.Empty) = 0 Then
                oDBAccess = New DBAccess
            Else
                oDBAccess = New DBAccess(Me.sConnString, Me.sProviderString)
            End If

            SqlString = "SELECT StepType FROM WorkflowProcessStepInstance WHERE ProcessStepInstanceId=?"

            objParameters.Add(New Albezo.CommonServices.DataAccess.CPDBParameter("@ProcessStepInstanceId", DbType.Guid, New Guid(sProcessStepInstanceID)))
            ' CloseConnection ties the connection's lifetime to the reader, so closing the reader
            ' in Finally also closes the connection.
            objReader = oDBAccess.ExecuteReader(SqlString, objParameters, CommandType.Text, CommandBehavior.CloseConnection, iCommandTimeOut)

            ' Only the first row is checked. A missing step instance leaves the result False
            ' rather than raising an error.
            If objReader.Read Then
                ' The step counts as a survey only for these two exact codes. Every other value
                ' returns False.
                If objReader.GetString(0) = "SAS" Or objReader.GetString(0) = "UAS" Then
                    bReturnValue = True
                End If
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message, ex)

        Finally
            ' The reader is closed before its DBAccess is released.
            If Not objReader Is Nothing Then
                If Not objReader.IsClosed Then
                    objReader.Close()
                End If
                objReader.Dispose()
                objReader = Nothing
            End If
            If Not oDBAccess Is Nothing Then
                oDBAccess.ReleaseObjects()
                oDBAccess = Nothing
            End If
        End Try

        Return bReturnValue

    End Function


End Class
End Namespace
