Imports System.Data.SqlClient
Imports Albezo.CommonServices.DataAccess
Imports Xunit

Public Class DataAccessTests

    <Fact>
    Public Sub ConnectionIsBuiltFromTheEncryptedSetting()
        ' The SqlClient provider: CreateConnection takes the encrypted SQLSettings value, decrypts
        ' it and gives a SqlConnection that is built but not opened.
        Dim factory As New CPProviderFactory("SqlClient")
        Dim conn As IDbConnection = factory.CreateConnection(SQLSettings)

        Assert.IsType(Of SqlConnection)(conn)
        ' The connection string equals the plain text that App.config holds encrypted, so the
        ' setting was decrypted with the connection seed before use.
        Assert.Equal(UnreachableServer, conn.ConnectionString)
        ' Still closed, so building the connection never contacts the server, and this test needs
        ' no database.
        Assert.Equal(ConnectionState.Closed, conn.State)

        ' A plain (not encrypted) setting does not pass as a connection string.
        Assert.ThrowsAny(Of Exception)(Sub() factory.CreateConnection(UnreachableServer))
    End Sub

    <Fact>
    Public Sub PlaceholdersAreRewrittenInOrderAndParametersTyped()
        Dim factory As New CPProviderFactory()
        Dim cmd As IDbCommand = factory.CreateCommand("SELECT Name || ' ' || Code FROM Role WHERE UPPER(Name) = ? AND Deleted = ?", Nothing)
        factory.AddParameter(cmd, "@Name", DbType.String, "ADMIN")
        factory.AddParameter(cmd, "@Deleted", DbType.Boolean, False)

        Assert.IsType(Of SqlCommand)(cmd)
        Assert.Equal("SELECT Name + ' ' + Code FROM Role WHERE (Name) = @Name AND Deleted = @Deleted", cmd.CommandText)
        Dim p As SqlParameter = CType(cmd.Parameters(1), SqlParameter)
        Assert.Equal("@Deleted", p.ParameterName)
        ' DbType.Boolean is sent as SqlDbType.Bit on SqlClient.
        Assert.Equal(SqlDbType.Bit, p.SqlDbType)
        ' Only the function name goes; names that merely contain those letters stay.
        Assert.Equal("SELECT UpperLimit FROM Rates WHERE (Code) = ?", factory.CreateCommand("SELECT UpperLimit FROM Rates WHERE UPPER(Code) = ?", Nothing).CommandText)

        ' A list of ids becomes one "?" each, then one typed @FIELD_n each.
        Dim ids As String = "{10000001-0000-0000-0000-000000000001},{10000001-0000-0000-0000-000000000002}"
        ' BuildParameters gives one "?" for each comma-separated id, two here. AppendParameters
        ' then adds the matching parameters, named @FIELD_0, @FIELD_1 by position.
        Dim inList As IDbCommand = factory.CreateCommand("SELECT 1 FROM Resources WHERE ResourceId IN (" & CPProviderFactory.BuildParameters(ids) & ")", Nothing)
        CPProviderFactory.AppendParameters(ids, inList)
        Assert.EndsWith("IN (@FIELD_0,@FIELD_1)", inList.CommandText)
        ' Each braced id is parsed into a Guid value, so the parameter carries a Guid and not the
        ' text.
        Assert.Equal(New Guid("10000001-0000-0000-0000-000000000002"), CType(inList.Parameters(1), SqlParameter).Value)

        ' Stored procedures keep their text; output parameters carry size and direction.
        Dim sp As IDbCommand = factory.CreateCommand("FindAllFeaturesByResource?", CommandType.StoredProcedure, 1, Nothing)
        ' This overload takes a size and a direction and returns the parameter, so both can be
        ' checked on it.
        Dim output As IDbDataParameter = factory.AddParameter(sp, "@Name", DbType.String, 50, ParameterDirection.Output)
        ' With CommandType.StoredProcedure the text is left alone, even the "?" in the name.
        Assert.Equal("FindAllFeaturesByResource?", sp.CommandText)
        Assert.Equal(50, output.Size)
        Assert.Equal(ParameterDirection.Output, output.Direction)
    End Sub

    <Fact>
    Public Sub OleDbProviderSendsGuidsAsTextAndBooleansAsNumbers()
        Dim factory As New CPProviderFactory("OleDB")
        Dim cmd As IDbCommand = factory.CreateCommand("SELECT 1 WHERE RoleId = ? AND Deleted = ?", Nothing)
        Dim id As IDataParameter = factory.AddParameter(cmd, "@RoleId", DbType.Guid, New Guid("10000001-0000-0000-0000-00000000000a"))
        Dim flag As IDataParameter = factory.AddParameter(cmd, "@Deleted", DbType.Boolean, True)

        ' The OleDB provider keeps positional "?" placeholders, so nothing in the text is
        ' rewritten.
        Assert.Equal("SELECT 1 WHERE RoleId = ? AND Deleted = ?", cmd.CommandText)
        Assert.Equal(DbType.String, id.DbType)
        ' The Guid goes as uppercase braced text typed DbType.String, and True goes as Int32 1.
        Assert.Equal("{10000001-0000-0000-0000-00000000000A}", id.Value)
        Assert.Equal(DbType.Int32, flag.DbType)
        Assert.Equal(1, flag.Value)
    End Sub

    <Fact>
    Public Sub XmlParametersAreTypedAndBadValuesBecomeNull()
        Dim factory As New CPProviderFactory()
        Dim cmd As IDbCommand = factory.CreateCommand("P_Save", CommandType.StoredProcedure, 3, Nothing)
        ' Each <param> gives a name, a type, an optional direction and its value as element text.
        factory.XmlToCmdParameters(cmd, "<params><param name=""@Id"" type=""guid"">10000001-0000-0000-0000-000000000001</param>" &
                                        "<param name=""@Count"" type=""int"">seven</param>" &
                                        "<param name=""@Total"" type=""decimal"" direction=""output"" /></params>")

        Assert.Equal(New Guid("10000001-0000-0000-0000-000000000001"), CType(cmd.Parameters("@Id"), IDataParameter).Value)
        ' "seven" cannot be read as an int and becomes DBNull.Value rather than an exception.
        Assert.Equal(DBNull.Value, CType(cmd.Parameters("@Count"), IDataParameter).Value)
        ' An empty element with direction="output" becomes an output parameter.
        Assert.Equal(ParameterDirection.Output, CType(cmd.Parameters("@Total"), IDataParameter).Direction)
    End Sub

    <Fact>
    Public Sub DBAccessReachesTheServerThatSQLSettingsNames()
        Using dba As New DBAccess
            Dim params As New ArrayList From {New CPDBParameter("@Code", DbType.String, "B073")}
            ' DBAccess takes its connection from SQLSettings, and the SqlException shows it got as
            ' far as opening the unreachable server. Parameters go in as an ArrayList of
            ' CPDBParameter.
            Assert.Throws(Of SqlException)(Sub() dba.ExecuteScalar("SELECT Name FROM FeatureDescription WHERE FeatureCode = ?", params))
        End Using
        Assert.Throws(Of SqlException)(Sub() DBAccess.GetConnection())

        ' GetCPGuid uppercases the id and wraps it in braces. Text that is not a Guid throws
        ' ArgumentException.
        Assert.Equal("{10000001-0000-0000-0000-00000000000A}", DBAccess.GetCPGuid("10000001-0000-0000-0000-00000000000a"))
        Assert.Throws(Of ArgumentException)(Sub() DBAccess.GetCPGuid("not a guid"))
    End Sub

End Class
