''' <summary>
''' Base of Executor and of the COM classes that reach the database. msConnectionString is the
''' encrypted connection string they fall back on when the caller hands in no connection
''' (oDBConnection Nothing or empty): the session's "DSN", as ExportUtility and Utility.Main read
''' their connection strings.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)>
Public Class DBConnectedObject

    Protected msConnectionString As String

    Public Sub New()
        msConnectionString = ApplicationSettings.GetSessionProperty("DSN")
    End Sub

End Class
