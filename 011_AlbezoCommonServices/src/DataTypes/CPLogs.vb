Namespace DataTypes
''' <summary>
''' Represents the collection of log messages
''' </summary>
Public Class CPLogs
    Inherits List(Of CPLog)

    Public Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' Adds log message
    ''' </summary>
    Public Function AddLog(ByVal level As CommonServices.Enumerations.CPLogLevelType, ByVal message As String) As Int32
        ' Returns the index of the new entry, which is always the last position.
        Dim log As CPLog = New CPLog(level, message)
        MyBase.Add(log)
        Return MyBase.Count - 1
    End Function

    ''' <remarks>
    '''     Appends one LogMessages object to another.
    ''' </remarks>
    Public Function Append(ByVal value As CPLogs) As Int16
        Dim lCount As Int16

        ' Nothing or an empty list adds nothing and returns 0.
        If Not (value Is Nothing) AndAlso value.Count > 0 Then
            ' The count is converted to Short, so more than 32767 entries overflow.
            For lCount = 0 To CShort(value.Count - 1)
                Me.Add(value(lCount))
            Next lCount
            Return lCount
        End If
        Return 0
    End Function

End Class
End Namespace
