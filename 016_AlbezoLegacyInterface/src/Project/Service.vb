' Exposes to COM a single lookup that reads an engagement's time-approval flag from the Engagement
' table. The method builds a one-parameter query and runs it through the inherited MainExecute.
' Any error is passed to RaiseErrorToEventLog, after which the method exits through a shared exit
' label.
Imports ADODB

Namespace Project
    <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual),
     System.Runtime.InteropServices.ComVisible(True),
     System.Runtime.InteropServices.Guid("005ab586-baa5-47ae-a020-55a9c806b074"),
     System.Runtime.InteropServices.ProgId("CPProject.Service")>
    Public Class Service
        Inherits Executor

        ' Constants
        Private Const msOBJECT_NAME As String = "Albezo.CPProject.Service"

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Returns whether the Enable Time Approval check box is selected for this project.
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        Public Function GetEnableTimeApproval(ByVal oDBConnection As Object _
        , ByVal sEngagementId As String) As Boolean

            Dim oParameters(0) As Object

            Dim rsValues As ADODB.Recordset = Nothing
            Dim sSQL As String = String.Empty

            On Error GoTo CatchAllErrors

            ' A blank or whitespace-only id returns False without touching the database.
            If (Len(Trim(sEngagementId)) = 0) Then
                Return False
            End If

            sSQL = " SELECT EnableProjectTimeApproval from Engagement " & _
                   " WITH (NOLOCK) " & _
                   " where EngagementId=?"

            ' Each parameter is described by name, ADO type, direction, size and value. The size
            ' is left as Nothing, and the parameter list is wrapped in another array before being
            ' handed to MainExecute.
            oParameters(0) = New Object() _
                                    {"Engagementid", DataTypeEnum.adGUID _
                                    , ParameterDirectionEnum.adParamInput, Nothing, sEngagementId}


            rsValues = MainExecute( _
            oDBConnection, msConnectionString, True, sSQL, New Object() {oParameters})

            ' When no engagement matches, the function value is never assigned, so the default
            ' False is returned.
            If Not rsValues.EOF Then
                GetEnableTimeApproval = rsValues.Fields("EnableProjectTimeApproval").Value
            End If
            rsValues.Close()

CleanExit:
            Exit Function

' On any error, the recordset is closed if it is still open before logging. Resume CleanExit then
' leaves the function value as it was, which is False unless it had already been set.
CatchAllErrors:
            If Not rsValues Is Nothing Then
                If rsValues.State = ADODB.ObjectStateEnum.adStateOpen Then rsValues.Close()
            rsValues = Nothing
            End If

            RaiseErrorToEventLog(True)
            Resume CleanExit

        End Function 'GetEnableTimeApproval

    End Class 'Service
End Namespace
