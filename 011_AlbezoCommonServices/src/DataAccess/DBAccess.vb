' Runs SQL text or stored procedures through a provider factory, either as single calls or as a
' batch inside one transaction held on the instance. Each plain Execute method opens a fresh
' connection into m_oConnection, builds Command, copies each CPDBParameter onto it, runs it and
' then calls ReleaseObjects; ExecuteReader instead leaves the connection to its reader. The
' transactional methods open a connection and begin m_oDBTran on first use, reuse both afterwards
' and roll back on error. The caller ends a batch with CommitTran or RollbackTran, then
' ReleaseObjects or Dispose. Every method writes the same instance fields, so an instance serves
' one call sequence at a time.
Imports System.Data
Imports System.Data.SqlClient

Namespace DataAccess
    Public Class DBAccess
        Implements IDisposable

        ''' <summary>
        ''' Holds the connection of the current call or of the open transaction batch. Each
        ''' non-transactional Execute call replaces it, and ReleaseObjects sets it to Nothing.
        ''' </summary>
        Private m_oConnection As IDbConnection
        ''' <summary>
        ''' Stays Nothing when the two-argument constructor gets an empty string, and that Nothing
        ''' is then passed to CreateConnection on every call.
        ''' </summary>
        Private m_sConnectionString As String
        ''' <summary>
        ''' Holds the transaction begun by the first transactional call. It is kept until
        ''' CommitTran, RollbackTran or an error path sets it to Nothing; ReleaseObjects does not
        ''' touch it.
        ''' </summary>
        Private m_oDBTran As IDbTransaction
        Private m_disposedValue As Boolean = False

        ''' <summary>
        ''' Left Nothing by the two-argument constructor when sProvider is empty, and every Execute
        ''' method then fails at its first use of DataProvider.
        ''' </summary>
        Public DataProvider As CPProviderFactory
        ''' <summary>
        ''' After ExecuteReader or a successful transactional call this still holds the last
        ''' command. After the other Execute methods, ReleaseObjects has already set it to Nothing.
        ''' </summary>
        Public Command As IDbCommand

#Region "Constructor and destructor"
        ''' <summary>
        ''' Reads the connection string from the SQLSettings app setting and the provider name from
        ''' the Provider app setting. A missing key yields Nothing.
        ''' </summary>
        Public Sub New()
            m_sConnectionString = System.Configuration.ConfigurationManager.AppSettings("SQLSettings")
            DataProvider = New CPProviderFactory(System.Configuration.ConfigurationManager.AppSettings("Provider"))
        End Sub

        ''' <summary>
        ''' Len returns 0 for Nothing as well as for an empty string, so either one leaves the
        ''' matching field unset.
        ''' </summary>
        Public Sub New(ByVal ConnectionString As String, Optional ByVal sProvider As String = "SqlClient")
            If Len(ConnectionString) > 0 Then
                m_sConnectionString = ConnectionString
            End If
            If Len(sProvider) > 0 Then
                DataProvider = New CPProviderFactory(sProvider)
            End If
        End Sub
#End Region

#Region "Public Methods"
#Region "Database Execution"

        ''' <summary>
        ''' Returns the affected-row count. A CommandTimeout of 0 or less keeps the provider's
        ''' default timeout. The Finally block disposes the command and the connection whether the
        ''' call succeeds or throws.
        ''' </summary>
        Public Function ExecuteNonQuery(ByVal SqlStatement As String, Optional ByVal Parameters As ArrayList = Nothing, Optional ByVal CommandType As CommandType = CommandType.Text, Optional ByVal CommandTimeout As Integer = 0) As Integer
            Dim iRows As Integer = 0
            Dim iParas As Integer = 0
            Dim oParaDesc As CPDBParameter
            Try
                With DataProvider
                    m_oConnection = .CreateConnection(m_sConnectionString)
                    m_oConnection.Open()

                    Command = .CreateCommand(SqlStatement, m_oConnection)
                    Command.CommandType = CommandType
                    If (CommandTimeout > 0) Then
                        Command.CommandTimeout = CommandTimeout
                    End If
                    If Not Parameters Is Nothing Then
                        For iParas = 0 To Parameters.Count - 1
                            ' Each ArrayList item must be a CPDBParameter, or CType throws
                            ' InvalidCastException. Only the name, DbType and Value are copied, so
                            ' Direction and Size are ignored here.
                            oParaDesc = CType(Parameters(iParas), CPDBParameter)
                            .AddParameter(Command, oParaDesc.ParameterName, oParaDesc.DbType, oParaDesc.Value)
                        Next
                    End If

                    iRows = Command.ExecuteNonQuery()
                End With
            Catch exp As Exception
                Throw exp
            Finally
                ReleaseObjects()
            End Try

            Return iRows
        End Function

        ''' <summary>
        ''' Returns the first column of the first row, Nothing when there are no rows, and DBNull
        ''' for a database NULL. The value is already read when the Finally block releases the
        ''' connection.
        ''' </summary>
        Public Function ExecuteScalar(ByVal SqlStatement As String, Optional ByVal Parameters As ArrayList = Nothing, Optional ByVal CommandType As CommandType = CommandType.Text, Optional ByVal CommandTimeout As Integer = 0) As Object
            Dim iParas As Integer = 0
            Dim oParaDesc As CPDBParameter
            Dim oValue As Object
            Try
                With DataProvider
                    m_oConnection = .CreateConnection(m_sConnectionString)
                    m_oConnection.Open()

                    Command = .CreateCommand(SqlStatement, m_oConnection)
                    Command.CommandType = CommandType
                    If (CommandTimeout > 0) Then
                        Command.CommandTimeout = CommandTimeout
                    End If
                    If Not Parameters Is Nothing Then
                        For iParas = 0 To Parameters.Count - 1
                            oParaDesc = CType(Parameters(iParas), CPDBParameter)
                            .AddParameter(Command, oParaDesc.ParameterName, oParaDesc.DbType, oParaDesc.Value)
                        Next
                    End If

                    oValue = Command.ExecuteScalar
                End With
            Catch exp As Exception
                Throw exp
            Finally
                ReleaseObjects()
            End Try

            Return oValue
        End Function

        ''' <summary>
        ''' A successful call does not run ReleaseObjects, because disposing the connection would
        ''' break the returned reader. With the default CloseConnection the connection closes when
        ''' the caller closes the reader. A caller passing another behaviour must close the
        ''' connection itself, and m_oConnection keeps referencing it until the next call.
        ''' </summary>
        Public Function ExecuteReader(ByVal SqlStatement As String, Optional ByVal Parameters As ArrayList = Nothing, Optional ByVal CommandType As CommandType = CommandType.Text, Optional ByVal CmdBehavior As CommandBehavior = CommandBehavior.CloseConnection, Optional ByVal CommandTimeout As Integer = 0) As IDataReader
            Dim oReader As IDataReader
            Dim iParas As Integer = 0
            Dim oParaDesc As CPDBParameter
            Try
                With DataProvider
                    m_oConnection = .CreateConnection(m_sConnectionString)
                    m_oConnection.Open()

                    Command = .CreateCommand(SqlStatement, m_oConnection)
                    Command.CommandType = CommandType
                    If (CommandTimeout > 0) Then
                        Command.CommandTimeout = CommandTimeout
                    End If

                    If Not Parameters Is Nothing Then
                        For iParas = 0 To Parameters.Count - 1
                            oParaDesc = CType(Parameters(iParas), CPDBParameter)
                            .AddParameter(Command, oParaDesc.ParameterName, oParaDesc.DbType, oParaDesc.Value)
                        Next
                    End If

                    oReader = Command.ExecuteReader(CmdBehavior)
                End With
            Catch exp As Exception
                ' The connection is released here only on failure, since then no reader exists to
                ' own it.
                ReleaseObjects()
                Throw exp
            End Try
            Return oReader
        End Function

        ''' <summary>
        ''' Runs a reader inside the instance's transaction. A connection and a transaction are
        ''' created only when m_oConnection is Nothing or closed; otherwise both are reused, so this
        ''' call can follow ExecuteWithTran in the same batch. The caller should close the reader
        ''' before the next command runs on that connection.
        ''' </summary>
        Public Function ExecuteReaderWithTran(ByVal SqlStatement As String, Optional ByVal Parameters As ArrayList = Nothing, Optional ByVal CommandType As CommandType = CommandType.Text, Optional ByVal CmdBehavior As CommandBehavior = CommandBehavior.CloseConnection, Optional ByVal CommandTimeout As Integer = 0) As IDataReader
            Dim oReader As IDataReader
            Dim iParas As Integer = 0
            Dim oParaDesc As CPDBParameter
            Try
                With DataProvider
                    If (m_oConnection Is Nothing OrElse m_oConnection.State = (ConnectionState.Closed)) Then
                        m_oConnection = DataProvider.CreateConnection(m_sConnectionString)
                        m_oConnection.Open()
                        m_oDBTran = m_oConnection.BeginTransaction
                    End If

                    Command = .CreateCommand(SqlStatement, m_oConnection)
                    Command.CommandType = CommandType
                    If (CommandTimeout > 0) Then
                        Command.CommandTimeout = CommandTimeout
                    End If
                    ' This is assigned even when m_oDBTran is Nothing, for example after
                    ' CommitTran left the connection open, and the command then runs without a
                    ' transaction.
                    Command.Transaction = m_oDBTran

                    If Not Parameters Is Nothing Then
                        For iParas = 0 To Parameters.Count - 1
                            oParaDesc = CType(Parameters(iParas), CPDBParameter)
                            .AddParameter(Command, oParaDesc.ParameterName, oParaDesc.DbType, oParaDesc.Value)
                        Next
                    End If

                    ' Closing the connection would roll back the transaction, so the reader never
                    ' closes it here.
                    oReader = Command.ExecuteReader(CmdBehavior And Not CommandBehavior.CloseConnection)
                End With
            Catch exp As Exception
                ' A transaction whose Connection is Nothing has already completed, so Rollback is
                ' skipped for it. The field is cleared either way and the connection is disposed,
                ' which ends the batch.
                If Not m_oDBTran Is Nothing Then
                    If Not m_oDBTran.Connection Is Nothing Then
                        m_oDBTran.Rollback()
                        m_oDBTran.Dispose()
                    End If
                    m_oDBTran = Nothing
                End If
                ReleaseObjects()
                Throw exp
            End Try
            Return oReader
        End Function

        ''' <summary>
        ''' Fills a new DataSet with every result set the command returns; the adapter names them
        ''' Table, Table1 and so on. SchemaAction decides whether unmatched columns are added (the
        ''' default), ignored or raise an error. Everything is read before the Finally block
        ''' releases the connection, so the returned DataSet needs no open connection.
        ''' </summary>
        Public Function ExecuteDataSet(ByVal SqlStatement As String, Optional ByVal Parameters As ArrayList = Nothing, Optional ByVal CommandType As CommandType = CommandType.Text, Optional ByVal SchemaAction As MissingSchemaAction = MissingSchemaAction.Add, Optional ByVal CommandTimeout As Integer = 0) As DataSet
            Dim da As IDbDataAdapter = Nothing
            Dim ds As DataSet
            Dim iRows As Integer = 0
            Dim iParas As Integer = 0
            Dim oParaDesc As CPDBParameter
            Try
                With DataProvider
                    m_oConnection = .CreateConnection(m_sConnectionString)
                    m_oConnection.Open()

                    Command = .CreateCommand(SqlStatement, m_oConnection)
                    Command.CommandType = CommandType
                    If (CommandTimeout > 0) Then
                        Command.CommandTimeout = CommandTimeout
                    End If

                    If Not Parameters Is Nothing Then
                        For iParas = 0 To Parameters.Count - 1
                            oParaDesc = CType(Parameters(iParas), CPDBParameter)
                            .AddParameter(Command, oParaDesc.ParameterName, oParaDesc.DbType, oParaDesc.Value)
                        Next
                    End If

                    da = DataProvider.CreateDataAdapter(Command)
                    da.MissingSchemaAction = SchemaAction
                    ds = New DataSet()
                    iRows = da.Fill(ds)
                End With
            Catch exp As Exception
                Throw exp
            Finally
                If Not da Is Nothing Then
                    da = Nothing
                End If
                ReleaseObjects()
            End Try
            Return ds
        End Function

        ''' <summary>
        ''' Runs one statement inside the instance's transaction and returns its affected-row count.
        ''' A connection and a transaction are created only when m_oConnection is Nothing, so
        ''' ReleaseObjects must run after CommitTran or RollbackTran before a new batch can begin. A
        ''' non-transactional Execute call in mid-batch replaces m_oConnection with its own
        ''' connection and releases that one, so the batch's connection is no longer referenced.
        ''' </summary>
        Public Function ExecuteWithTran(ByVal SqlStatement As String, Optional ByVal Parameters As ArrayList = Nothing, Optional ByVal CommandType As CommandType = CommandType.Text, Optional ByVal CommandTimeout As Integer = 0) As Integer
            Dim iRows As Integer = 0
            Dim iParas As Integer = 0
            Dim oParaDesc As CPDBParameter
            Try
                If m_oConnection Is Nothing Then
                    m_oConnection = DataProvider.CreateConnection(m_sConnectionString)
                    m_oConnection.Open()
                    m_oDBTran = m_oConnection.BeginTransaction()
                End If
                With DataProvider
                    Command = .CreateCommand(SqlStatement, m_oConnection)
                    Command.CommandType = CommandType
                    If (CommandTimeout > 0) Then
                        Command.CommandTimeout = CommandTimeout
                    End If
                    Command.Transaction = m_oDBTran
                    If Not Parameters Is Nothing Then
                        For iParas = 0 To Parameters.Count - 1
                            oParaDesc = CType(Parameters(iParas), CPDBParameter)
                            .AddParameter(Command, oParaDesc.ParameterName, oParaDesc.DbType, oParaDesc.Value)
                        Next
                    End If
                    iRows = Command.ExecuteNonQuery()
                End With
                Return iRows
            Catch exp As Exception
                ' On failure the whole batch is rolled back, including earlier calls that
                ' succeeded. The connection is also disposed, so the next transactional call
                ' starts a fresh transaction.
                If Not m_oDBTran Is Nothing Then
                    If Not m_oDBTran.Connection Is Nothing Then
                        m_oDBTran.Rollback()
                        m_oDBTran.Dispose()
                    End If
                    m_oDBTran = Nothing
                End If
                ReleaseObjects()
                Throw exp
            End Try
        End Function

        Public Function ExecuteSPWithOutputValue(ByVal SqlStatement As String, Optional ByVal Parameters As ArrayList = Nothing, Optional ByVal CommandType As CommandType = CommandType.StoredProcedure, Optional ByVal CommandTimeout As Integer = 0) As Hashtable
            Dim iRows As Integer = 0
            Dim iParas As Integer = 0
            Dim oOutputValue As Hashtable
            Dim oParaDesc As CPDBParameter
            Try
                oOutputValue = New Hashtable()
                With DataProvider
                    m_oConnection = .CreateConnection(m_sConnectionString)
                    m_oConnection.Open()
                    Command = .CreateCommand(SqlStatement, m_oConnection)
                    Command.CommandType = CommandType
                    If (CommandTimeout > 0) Then
                        Command.CommandTimeout = CommandTimeout
                    End If
                    If Not (Parameters Is Nothing) Then
                        For iParas = 0 To Parameters.Count - 1
                            oParaDesc = CType(Parameters(iParas), CPDBParameter)
                            ' A positive Size selects the overload that sets size and direction
                            ' but no value. Otherwise the value is passed and the direction is set
                            ' on the returned parameter.
                            If (oParaDesc.Size > 0) Then
                                .AddParameter(Command, oParaDesc.ParameterName, oParaDesc.DbType, oParaDesc.Size, oParaDesc.Direction)
                            Else
                                .AddParameter(Command, oParaDesc.ParameterName, oParaDesc.DbType, oParaDesc.Value).Direction = oParaDesc.Direction
                            End If
                        Next
                    End If
                    ' Output and return values are filled in only after execution, so they are
                    ' read in a second pass over the same list.
                    iRows = Command.ExecuteNonQuery()
                    oOutputValue.Add("RowAmount", iRows)
                    If Not (Parameters Is Nothing) Then
                        For iParas = 0 To Parameters.Count - 1
                            oParaDesc = CType(Parameters(iParas), CPDBParameter)
                            Select Case oParaDesc.Direction
                                Case ParameterDirection.InputOutput, ParameterDirection.Output, ParameterDirection.ReturnValue
                                    oOutputValue.Add(oParaDesc.ParameterName, Command.Parameters(oParaDesc.ParameterName).Value)
                            End Select
                        Next
                    End If
                End With
            Catch exp As Exception
                Throw exp
            Finally
                ReleaseObjects()
            End Try
            Return oOutputValue
        End Function

        ''' <summary>
        ''' Same result as ExecuteSPWithOutputValue, but joined to the instance's transaction under
        ''' the same create-when-Nothing rule as ExecuteWithTran. On failure the transaction is
        ''' rolled back and cleared, but the connection stays in m_oConnection until ReleaseObjects
        ''' or Dispose.
        ''' </summary>
        Public Function ExecuteSPWithTranWithOutputValue(ByVal SqlStatement As String, Optional ByVal Parameters As ArrayList = Nothing, Optional ByVal CommandType As CommandType = CommandType.StoredProcedure, Optional ByVal CommandTimeout As Integer = 0) As Hashtable
            Dim iRows As Integer = 0
            Dim iParas As Integer = 0
            Dim oOutputValue As Hashtable
            Dim oParaDesc As CPDBParameter
            Try
                oOutputValue = New Hashtable()
                If m_oConnection Is Nothing Then
                    m_oConnection = DataProvider.CreateConnection(m_sConnectionString)
                    m_oConnection.Open()
                    m_oDBTran = m_oConnection.BeginTransaction()
                End If
                With DataProvider
                    Command = .CreateCommand(SqlStatement, m_oConnection)
                    Command.CommandType = CommandType
                    If (CommandTimeout > 0) Then
                        Command.CommandTimeout = CommandTimeout
                    End If
                    Command.Transaction = m_oDBTran
                    If Not (Parameters Is Nothing) Then
                        For iParas = 0 To Parameters.Count - 1
                            oParaDesc = CType(Parameters(iParas), CPDBParameter)
                            If (oParaDesc.Size > 0) Then
                                .AddParameter(Command, oParaDesc.ParameterName, oParaDesc.DbType, oParaDesc.Size, oParaDesc.Direction)
                            Else
                                .AddParameter(Command, oParaDesc.ParameterName, oParaDesc.DbType, oParaDesc.Value).Direction = oParaDesc.Direction
                            End If
                        Next
                    End If
                    iRows = Command.ExecuteNonQuery()
                    oOutputValue.Add("RowAmount", iRows)
                    If Not (Parameters Is Nothing) Then
                        For iParas = 0 To Parameters.Count - 1
                            oParaDesc = CType(Parameters(iParas), CPDBParameter)
                            Select Case oParaDesc.Direction
                                Case ParameterDirection.InputOutput, ParameterDirection.Output, ParameterDirection.ReturnValue
                                    oOutputValue.Add(oParaDesc.ParameterName, Command.Parameters(oParaDesc.ParameterName).Value)
                            End Select
                        Next
                    End If
                End With
            Catch exp As Exception
                If Not m_oDBTran Is Nothing Then
                    If Not m_oDBTran.Connection Is Nothing Then
                        m_oDBTran.Rollback()
                        m_oDBTran.Dispose()
                    End If
                    m_oDBTran = Nothing
                End If
                Throw exp
            End Try
            Return oOutputValue
        End Function
#End Region

        ''' <summary>
        ''' Disposing a connection that still has an uncommitted transaction rolls that transaction
        ''' back. Dispose sets m_disposedValue after calling this.
        ''' </summary>
        Public Sub ReleaseObjects()
            If Not Command Is Nothing Then
                Command.Dispose()
                Command = Nothing
            End If
            If Not m_oConnection Is Nothing Then
                m_oConnection.Dispose()
                m_oConnection = Nothing
            End If
        End Sub
#End Region

        ''' <summary>
        ''' Commits only while the transaction is still live, meaning its Connection is set, then
        ''' disposes and clears it in any case. The connection stays open in m_oConnection, so
        ''' ReleaseObjects or Dispose must follow.
        ''' </summary>
        Public Sub CommitTran()
            If Not m_oDBTran Is Nothing Then
                If Not m_oDBTran.Connection Is Nothing Then
                    m_oDBTran.Commit()
                End If
                m_oDBTran.Dispose()
                m_oDBTran = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Mirrors CommitTran: it rolls back only a live transaction, always clears m_oDBTran and
        ''' leaves the connection for ReleaseObjects.
        ''' </summary>
        Public Sub RollbackTran()
            If Not m_oDBTran Is Nothing Then
                If Not m_oDBTran.Connection Is Nothing Then
                    m_oDBTran.Rollback()
                End If
                m_oDBTran.Dispose()
                m_oDBTran = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Opens a new connection from the same two app settings as the parameterless constructor.
        ''' No instance tracks this connection, so the caller must close or dispose it.
        ''' </summary>
        Public Shared Function GetConnection() As IDbConnection
            Dim sConnectionString As String
            Dim oDataProvider As CPProviderFactory
            Dim oConn As IDbConnection

            oDataProvider = New CPProviderFactory(System.Configuration.ConfigurationManager.AppSettings("Provider"))
            sConnectionString = System.Configuration.ConfigurationManager.AppSettings("SQLSettings")
            oConn = oDataProvider.CreateConnection(sConnectionString)
            oConn.Open()

            Return oConn
        End Function

        ''' <summary>
        ''' Turns a Guid or a GUID string into upper case wrapped in braces, and returns an empty
        ''' string for Nothing or a blank string. A Guid formats as 36 characters with hyphens, so
        ''' adding braces brings it to 38. A string of 36 characters gets braces, one of 38 is
        ''' returned upper-cased, and any other length throws ArgumentException. Only the length is
        ''' checked, not the characters.
        ''' </summary>
        Public Shared Function GetCPGuid(ByVal oVal As Object) As String
            Dim sGuid As String = String.Empty

            If oVal Is Nothing Then
                Return String.Empty
            End If

            ' Compares the runtime type name, so only an actual String reaches the blank check.
            ' Other types go on to the conversion and the length test.
            If oVal.GetType().ToString() = "System.String" Then
                If oVal.ToString().Trim().Length = 0 Then
                    Return String.Empty
                End If
            End If

            If oVal.GetType().ToString() = "System.Guid" Then
                sGuid = "{" + oVal.ToString().ToUpper + "}"
            Else
                sGuid = CType(oVal, String).ToUpper()
                If sGuid.Length = 36 Then
                    sGuid = "{" + sGuid + "}"
                ElseIf sGuid.Length <> 38 Then
                    Throw New ArgumentException("The parameter must be a GUID object or GUID string.")
                End If
            End If
            Return sGuid
        End Function

#Region "Dispose"
        Public Overloads Sub Dispose() Implements IDisposable.Dispose
            Call Dispose(True)
        End Sub

        ''' <summary>
        ''' Only the first call with disposing True releases the command and connection; later calls
        ''' do nothing. Call CommitTran first to keep any transactional work.
        ''' </summary>
        Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
            If Not Me.m_disposedValue Then
                If disposing Then
                    ReleaseObjects()
                    GC.SuppressFinalize(Me)
                End If
                Me.m_disposedValue = True
            End If
        End Sub
#End Region

    End Class

    ''' <summary>
    ''' Describes one command parameter. The plain Execute methods read only ParameterName, DbType
    ''' and Value. The stored-procedure methods also read Direction, and a Size above 0 makes them
    ''' create a sized parameter without a value.
    ''' </summary>
    Public Class CPDBParameter
        Public ParameterName As String
        Public DbType As DbType
        Public Value As Object
        Public Direction As ParameterDirection = ParameterDirection.Input
        Public Size As Integer = 0

        Public Sub New()

        End Sub

        Public Sub New(ByVal ParameterName As String, ByVal DbType As DbType, ByVal Value As Object)
            Me.ParameterName = ParameterName
            Me.DbType = DbType
            Me.Value = Value
        End Sub

        Public Sub New(ByVal ParameterName As String, ByVal DbType As DbType, ByVal Value As Object, ByVal Direction As ParameterDirection)
            Me.ParameterName = ParameterName
            Me.DbType = DbType
            Me.Value = Value
            Me.Direction = Direction
        End Sub

        ''' <summary>
        ''' Leaves Value as Nothing. A positive Size sends this descriptor through the sized
        ''' AddParameter overload in the stored-procedure methods.
        ''' </summary>
        Public Sub New(ByVal ParameterName As String, ByVal DbType As DbType, ByVal Direction As ParameterDirection, ByVal Size As Integer)
            Me.ParameterName = ParameterName
            Me.DbType = DbType
            Me.Direction = Direction
            Me.Size = Size
        End Sub
    End Class

    ''' <summary>
    ''' Mutable holder for a name, an Int16 type code and a string value; nothing in this class
    ''' interprets the type code.
    ''' </summary>
    Public Class ParamValue
        Dim _sName As String
        Dim _iType As Int16
        Dim _sValue As String

        Sub New(ByVal sName As String, ByVal iType As Int16, ByVal sValue As String)
            _sName = sName
            _iType = iType
            _sValue = sValue
        End Sub

        Public Property sName() As String
            Get
                Return _sName
            End Get
            Set(ByVal value As String)
                _sName = value
            End Set
        End Property

        Public Property iType() As Int16
            Get
                Return _iType
            End Get
            Set(ByVal value As Int16)
                _iType = value
            End Set
        End Property

        Public Property sValue() As String
            Get
                Return _sValue
            End Get
            Set(ByVal value As String)
                _sValue = value
            End Set
        End Property
    End Class
End Namespace
