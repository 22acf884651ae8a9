Imports System.Diagnostics
Imports System.IO
Imports Xunit

Public Class AldaNoTests

    ''' <summary>
    ''' mono AldaNo.exe x,SERVER,DATABASE: with no database to reach, the run stops before any change
    ''' and leaves "Could Not Connect to Server" in the event log.
    ''' </summary>
    <Fact>
    Public Sub RunStopsWhenTheServerCannotBeReached()
        Using store As New EventLogStore
            Dim start As New ProcessStartInfo("mono", "AldaNo.exe x,127.0.0.1,Albezo") With {
                .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory,
                .UseShellExecute = False
            }
            start.EnvironmentVariables("MONO_EVENTLOG_TYPE") = "local:" & store.Folder
            Using run As Process = Process.Start(start)
                Assert.True(run.WaitForExit(120000))
                Assert.Equal(0, run.ExitCode)
            End Using
            Assert.Contains("Could Not Connect to Server", store.Text)
        End Using
    End Sub

    ''' <summary>
    ''' SQLSettings is decrypted with AldaNo's seed and opened as an OLE DB connection string: the
    ''' failure logged comes from SqlClient opening the server it names.
    ''' </summary>
    <Fact>
    Public Sub SettingsAreDecryptedAndOpened()
        Using store As New EventLogStore
            Assert.False(modMain.ConnectUsingAppSettings())
            Assert.Contains("SqlClient Data Provider", store.Text)
        End Using
    End Sub

    ''' <summary>
    ''' The job's parameterised statements and procedures build their ADO parameters and reach the
    ''' connection (here one that is not open, so each logs ADO's error and returns -1), and the
    ''' reads it rests on answer as the job expects when the database cannot be read.
    ''' </summary>
    <Fact>
    Public Sub CallsReachTheConnection()
        Const ResourceId As String = "{10000000-0000-0000-0000-000000000001}"
        Using store As New EventLogStore
            modUtility.gConnection = New ADODB.Connection

            Assert.Equal(-1, modMain.InsertTerminationDate(ResourceId, DBNull.Value))
            Assert.Equal(-1, modMain.RemoveApprovers(ResourceId))
            Assert.Equal(-1, modUtility.CheckApprover(ResourceId, "TA"))
            Assert.Equal(-1, modUtility.UpdateWorkgroupMember(ResourceId, ResourceId, ResourceId, 0, Today, ResourceId, ResourceId))
            Dim entries As String() = store.Text.Split({"InstanceID:"}, StringSplitOptions.RemoveEmptyEntries)
            Assert.Equal(4, entries.Count(Function(e) e.Contains("The connection cannot be used to perform this operation")))

            ' No registration key can be read, and a failed read of the settings turns tracking on.
            Assert.Null(modUtility.GetRegistrationKey())
            Assert.True(modUtility.GetSecurityTracking())
        End Using
    End Sub

    ''' <summary>
    ''' A resource's signature is made from the registration key; without the key there is none.
    ''' </summary>
    <Fact>
    Public Sub SignaturesNeedTheRegistrationKey()
        Const ResourceId As String = "{10000000-0000-0000-0000-000000000002}"
        modUtility.GregKey = ""
        Assert.Null(modUtility.CreateResourceSignature(ResourceId, 0))

        modUtility.GregKey = "{10000000-0000-0000-0000-0000000000AA}"
        Dim signature As String = modUtility.CreateResourceSignature(ResourceId, 0)
        Assert.NotNull(signature)
        Assert.NotEqual(signature, modUtility.CreateResourceSignature(ResourceId, 1))
        modUtility.GregKey = "{10000000-0000-0000-0000-0000000000BB}"
        Assert.NotEqual(signature, modUtility.CreateResourceSignature(ResourceId, 0))
        modUtility.GregKey = Nothing
    End Sub

    ''' <summary>
    ''' Text rows of four and three elements, the first with a size, become ADO rows sized by the
    ''' text's length, as their type is a variable-length one.
    ''' </summary>
    <Fact>
    Public Sub TextParameterRowsAreSizedByTheirValue()
        Dim rows As Object() = {New Object() {"@Name", ADODB.DataTypeEnum.adVarChar, 50, "abcd"},
                                New Object() {"@Code", ADODB.DataTypeEnum.adVarChar, "abc"}}

        Dim result As Object() = COMUtils.ASPParmTOADOParm(New Object() {rows})

        Assert.Equal(New Object() {"@Name", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 4, "abcd"}, result(0))
        Assert.Equal(New Object() {"@Code", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 3, "abc"}, result(1))
    End Sub

End Class
