Imports Albezo.Base.UIBase
Imports Xunit

''' <summary>
''' ApiConnection: Login checks the settings and the user, then opens the database that SQLSettings
''' names (here a server that does not answer); ConnectFromWS takes a user the web service has
''' already checked and builds the ADO connection string from the decrypted settings.
''' </summary>
Public Class ApiConnectionTests

    <Fact>
    Public Sub Login_ReadsSQLSettingsAndOpensThatDatabase()
        Dim con As New ApiConnection(CPAppType.ProductionInterface)
        Assert.Equal(SQLSettings, con.ConnectionString)
        con.ConnectionString = DataAccessSettings

        Dim user As ApiUser = con.Login("pm@albezo.test", "secret")

        ' ValidateConnection got as far as opening the server: the failure is the SQL client's.
        Assert.Null(user)
        Assert.False(con.Connected)
        Assert.Equal(-1, con.CPException.Number)
        Assert.Contains("DBAccess.ExecuteReader", con.CPException.StackTrace)
        Assert.NotEmpty(con.CPException.Message)
    End Sub

    <Fact>
    Public Sub Login_RefusesMissingCredentialsAndSettingsBeforeTheDatabase()
        Dim con As New ApiConnection(CPAppType.ProductionInterface)
        Assert.Null(con.Login("pm@albezo.test", ""))
        Assert.Equal(-23, con.CPException.Number)

        ' Without the production-interface type nothing is read from the configuration.
        Dim bare As New ApiConnection()
        bare.LoginId = "pm@albezo.test"
        bare.LoginPassword = "secret"
        Assert.Null(bare.Login())
        Assert.Equal(-8, bare.CPException.Number)

        bare.ConnectionString = DataAccessSettings
        bare.LoginId = ""
        Assert.Null(bare.Login())
        Assert.Equal(-7, bare.CPException.Number)
        Assert.Contains("[LoginId]", bare.CPException.Message)
    End Sub

    <Fact>
    Public Sub ConnectFromWS_BuildsTheAdoConnectionFromTheDecryptedSettings()
        Dim con As New ApiConnection(CPAppType.ProductionInterface)
        con.ConnectionString = ApiConnection.GenerateConnectionStr("dbhost", "AlbezoDb", "api", "pw")
        Dim user As New ApiUser()
        user.UserId = "{6F9619FF-8B86-D011-B42D-00C04FC964FF}"
        user.LoginPassword = "secret"

        Assert.Equal(0, con.ConnectFromWS(user))

        Assert.True(con.Connected)
        Assert.True(user.LoginStatus)
        Assert.Equal("dbhost", con.ServerSettings.ServerName)
        Assert.Equal("AlbezoDb", con.ServerSettings.DatabaseName)
        Assert.Equal("server=dbhost;database=AlbezoDb;uid=api;pwd=pw;Trusted_Connection=No;provider=MSOLEDBSQL",
                     Decrypt(ApiConnectionSeed, con.ADOConnectionString))
    End Sub

    <Fact>
    Public Sub ConnectFromWS_RefusesOtherApplicationsAndUsersWithoutPassword()
        Dim user As New ApiUser()
        user.UserId = "{6F9619FF-8B86-D011-B42D-00C04FC964FF}"
        user.LoginPassword = "secret"
        Dim desktop As New ApiConnection(CPAppType.None)
        Assert.Equal(-1, desktop.ConnectFromWS(user))
        Assert.False(desktop.Connected)
        Assert.Equal(-9, desktop.CPException.Number)

        Dim noPassword As New ApiUser()
        noPassword.UserId = user.UserId
        noPassword.LoginPassword = ""
        Dim con As New ApiConnection(CPAppType.ProductionInterface)
        Assert.Equal(-9, con.ConnectFromWS(noPassword))
        Assert.False(con.Connected)
    End Sub

End Class
