' Builds SqlClient connections, commands, parameters and data adapters, and writes single table
' rows through the nested CPInsertUpdateDB. Connection strings are decrypted before use, and text
' commands pass through PrepareSQLStatement. Each AddParameter call on a text command replaces the
' first remaining "?" with the parameter name, so parameters must be added in the same order as
' their placeholders. BuildParameters produces matching "?" lists, and AppendParameters produces
' matching "@FIELD_0", "@FIELD_1"… parameters from delimited strings or ArrayLists. The Provider
' string chooses branches in several methods, but every object created is a SqlClient type. The
' shared helpers and CPInsertUpdateDB read the "Provider", "SQLSettings" and "CommandTimeOut"
' entries of appSettings.
Imports System
Imports System.Text
Imports System.Data
Imports System.Data.SqlClient
Imports System.Xml
Imports Albezo.CommonServices.DataAccess
Imports Albezo.CommonServices.DataAccess.CPProviderFactory
Imports System.Configuration.ConfigurationManager
Imports Microsoft.VisualBasic.CallType
Imports Albezo.CommonServices.Crypto
Namespace DataAccess

''' <summary>
'''     CPProviderFactory provides generic access to the database objects:
'''     adapters, command, connection, transaction and etc...
'''     And this class has the class "CPInsertUpdateDB" inside CPProviderFactory
'''     CPInsertUpdateDB provides the generic access to Update or Insert DB table, so
'''     that we don't need to provide the specific SQL string
'''     Notice: To use CPInsertUpdateDB Class, we should initialize the _Provider setting
'''             If _provider is not provided, the class will use default "SqlClient"
''' </summary>
''' <remarks></remarks>
Public Class CPProviderFactory

    ''' <summary>
    ''' Every Select Case on this field compares exact, case-sensitive text, so only "SqlClient" or
    ''' "OleDB" spelled exactly that way reaches a provider branch. A value such as "sqlclient"
    ''' falls through to the default handling in each method.
    ''' </summary>
    Private _provider As String = "SqlClient" ' default value
    ''' <summary>
    ''' CreateConnection passes this seed to Crypto.GenerateKey before every Decrypt call, so the
    ''' same seed is used for every connection string this class decrypts.
    ''' </summary>
    Private Const CPSEED As String = "{CONNECTION-STRING-KEY-SEED}"

#Region "Constructors "

    ''' <summary>
    '''     default constructor
    '''</summary>
    '''<remarks>
    '''</remarks>
    Public Sub New()

    End Sub

    ''' <summary>
    '''constructor using passing values
    '''</summary>
    '''<remarks>
    '''</remarks>
    Public Sub New(ByVal provider As String)
        ' A Nothing argument keeps the "SqlClient" default. Any other text, including an empty
        ' string, replaces it and is matched case-sensitively later.
        If Not provider Is Nothing Then
            _provider = provider
        End If
    End Sub

#End Region

#Region "Properties "

    ''' <summary>
    '''     Provider used to set which database we use 
    '''     "sqlclient" means SQL Server
    '''     "OleDb" means Access
    ''' </summary>
    ''' <remarks></remarks>
    Public Property Provider() As String
        Get
            Return _provider
        End Get
        Set(ByVal Value As String)
            ' Unlike the constructor, the setter accepts Nothing. Nothing matches no provider
            ' Case, so AddParameter then adds the parameter without placeholder rewriting, and
            ' CreateCommandBuilder returns Nothing.
            _provider = Value
        End Set
    End Property

#End Region

#Region "DataAdapter "

    ''' <summary>
    '''     create dataadapter to get result sets from database
    ''' </summary>
    ''' <param name="commandText">sql to get data</param>
    ''' <param name="connection">connection used by the select command</param>
    ''' <returns>IDataAdapter</returns>
    ''' <remarks></remarks>
    Public Function CreateDataAdapter(ByVal commandText As String, ByVal connection As IDbConnection) As IDataAdapter
        ' A SqlDataAdapter is created whatever Provider holds. Its SelectCommand comes from
        ' CreateCommand, so commandText goes through PrepareSQLStatement and picks up any
        ' CommandTimeOut setting.
        Dim adapter As IDataAdapter = New SqlClient.SqlDataAdapter()
        Try
            DirectCast(adapter, IDbDataAdapter).SelectCommand = CreateCommand(commandText, connection)
            Return adapter
        Catch e As Exception
            ' Callers get a plain Exception with the same message. Its InnerException is the
            ' caught exception's own InnerException, not the caught exception. The other catch
            ' blocks below rewrap the same way unless noted.
            Throw New Exception(e.Message, e.InnerException)
        End Try
    End Function

    ''' <summary>
    '''     create dataadapter to get result sets from database
    ''' </summary>
    ''' <param name="command">command that is to get the data </param>
    ''' <returns>IDataAdapter</returns>
    ''' <remarks>
    '''     We don't provide the connection here because the command already carries it
    ''' </remarks>
    Public Function CreateDataAdapter(ByVal command As IDbCommand) As IDataAdapter
        Dim adapter As IDataAdapter = New SqlClient.SqlDataAdapter()
        Try
            ' The command is attached as given and is not passed through PrepareSQLStatement. Its
            ' text and connection must already be set, because this overload takes no connection.
            DirectCast(adapter, IDbDataAdapter).SelectCommand = command
            Return adapter
        Catch e As Exception
            Throw New Exception(e.Message, e.InnerException)
        End Try
    End Function

#End Region

#Region "CreateParameter "

    ''' <summary>
    '''     Create parameter for query string
    ''' </summary>
    ''' <param name="paramName">name of parameter</param>
    ''' <param name="paramType">database type of parameter</param>
    ''' <returns>IDataParameter</returns>
    ''' <remarks></remarks>
    Public Function CreateParameter(ByVal paramName As String, ByVal paramType As DbType) As IDataParameter
        ' The parameter gets only a name and type. It is not attached to any command, and its
        ' Value is left for the caller to set.
        Dim param As IDataParameter = New SqlClient.SqlParameter()

        param.ParameterName = paramName
        param.DbType = paramType
        Return param
    End Function

    ''' <summary>
    '''     Create parameter for querys string 
    ''' </summary>
    ''' <param name="paramName">name of parameter</param>
    ''' <param name="paramType">database type of parameter</param>
    ''' <param name="value">value of parameter</param>
    ''' <returns>IDataParameter</returns>
    ''' <remarks>
    '''     This method defined the values attacked to parameter
    ''' </remarks>
    Public Function CreateParameter(ByVal paramName As String, ByVal paramType As DbType, ByVal value As Object) As IDataParameter
        Dim param As IDataParameter = New SqlClient.SqlParameter()

        Dim Str(1) As Object
        Try
            Str(0) = paramName
            Str(1) = paramType
            param.ParameterName = paramName
            param.DbType = paramType
            ' The value is stored exactly as passed. Unlike the OleDB branch of AddParameter,
            ' there is no Guid or Boolean conversion and no placeholder rewriting.
            param.Value = value
            Return param
        Catch e As Exception
            Throw New Exception(e.Message, e.InnerException)
        End Try
    End Function
	
#End Region

#Region "CreateConnection "

    ''' <summary>
    '''     estabish connection to SQL server
    ''' </summary>
    ''' <param name="connect">the encrypted string to connect Database</param>
    ''' <returns>IDbConnection</returns>
    ''' <remarks>
    '''     This function doesn't open connection, 
    '''     the call should open the connection 
    ''' </remarks>
    Public Function CreateConnection(ByVal connect As String) As IDbConnection
        Try
            ' The Using block disposes the Crypto object when the Return inside it runs. The
            ' connection is returned unopened, and the caller must open and close it.
            Using oEncrypt As New Crypto()
                Dim conn As IDbConnection = New SqlClient.SqlConnection
                ' The key is generated from CPSEED on each call, before Decrypt runs on the
                ' configured value.
                oEncrypt.GenerateKey(CPSEED)
                ' The decrypted text overwrites the parameter and is given only to the connection.
                ' The factory does not keep it.
                connect = oEncrypt.Decrypt(connect)

                conn.ConnectionString = connect
                Return conn
            End Using
        Catch e As Exception
            Throw New Exception(e.Message, e.InnerException)
        End Try
    End Function

#End Region

#Region "CreateCommand "

    ''' <summary>
    '''     create command for the provider object for access database
    ''' </summary>
    ''' <param name="cmdText">text for link to database </param>
    ''' <returns>Return IDbCommand</returns>
    ''' <remarks>
    '''     The command text is passed through PrepareSQLStatement
    ''' </remarks>
    Public Function CreateCommand(ByVal cmdText As String, ByVal connection As IDbConnection) As IDbCommand
        Dim command As IDbCommand = New SqlClient.SqlCommand()
        Try
            ' The text is prepared here, before any parameters are added. The AddParameter
            ' overloads later edit this prepared text when they replace "?" placeholders.
            command.CommandText = PrepareSQLStatement(cmdText)
            command.Connection = connection
            '---------------------------------------------------------
            ' Check for Command Time Out value, if it is not set to 
            ' default to 30 sec.
            '---------------------------------------------------------
            If System.Configuration.ConfigurationManager.AppSettings("CommandTimeOut") IsNot Nothing Then
                ' Only a numeric setting is applied. For example, "60" gives 60 seconds, and
                ' "12.5" passes IsNumeric and is converted by CType with banker's rounding to 12.
                ' A missing or non-numeric value leaves SqlCommand's own default. A negative
                ' number is rejected by the CommandTimeout setter, and that exception is rewrapped
                ' below.
                If (IsNumeric(System.Configuration.ConfigurationManager.AppSettings("CommandTimeOut"))) Then
                    command.CommandTimeout = CType(System.Configuration.ConfigurationManager.AppSettings("CommandTimeOut"), Integer)
                End If
            End If


            Return command
        Catch e As Exception
            Throw New Exception(e.Message, e.InnerException)
        End Try
    End Function

    ''' <summary>
    '''     create command for the provider object for access database
    ''' </summary>
    ''' <param name="cmdStoredProc">store procedure name contral SQL</param>
    ''' <param name="cmdType">commandType: StoredProcedure, TableDirect or Sql text</param>
    ''' <param name="ParamCount">count of parameter requeired by command</param>
    ''' <param name="connection"></param>
    ''' <returns>request provider object will be returned</returns>
    ''' <remarks></remarks>
    Public Function CreateCommand(ByVal cmdStoredProc As String, ByVal cmdType As CommandType, ByVal ParamCount As Integer, ByVal connection As IDbConnection) As IDbCommand
        Dim command As IDbCommand = New SqlClient.SqlCommand()
        Try
            ' The text here is stored without PrepareSQLStatement, so "||" and UPPER( are left
            ' unchanged. This suits stored procedure names, whose text must not be rewritten.
            command.CommandText = cmdStoredProc
            command.CommandType = cmdType
            command.Connection = connection

            '---------------------------------------------------------
            ' Check for Command Time Out value, if it is not set to 
            ' default to 30 sec.
            '---------------------------------------------------------
            If System.Configuration.ConfigurationManager.AppSettings("CommandTimeOut") IsNot Nothing Then
                ' This is the same CommandTimeOut rule as the text overload: a numeric setting is
                ' applied, and anything else keeps SqlCommand's default.
                If (IsNumeric(System.Configuration.ConfigurationManager.AppSettings("CommandTimeOut"))) Then
                    command.CommandTimeout = CType(System.Configuration.ConfigurationManager.AppSettings("CommandTimeOut"), Integer)
                End If
            End If


            Return command
        Catch e As Exception
            Throw New Exception(e.Message, e.InnerException)
        End Try
    End Function

    ''' <summary>
    '''     Returns the command unchanged
    ''' </summary>
    ''' <param name="oCommand">command object need to be prepared</param>
    ''' <returns>
    '''     prepared statement of command
    '''     The command object in this method is the result of CreateCommand 
    '''</returns>
    ''' <remarks></remarks>
    Public Function PrepareCommand(ByVal oCommand As IDbCommand) As IDbCommand
        Return oCommand
    End Function
    ''' <summary>
    '''     Returns the stored procedure command unchanged
    ''' </summary>
    ''' <param name="command">command object</param>
    ''' <returns>command object</returns>
    ''' <remarks></remarks>
    Public Function PrepareSP(ByVal command As IDbCommand) As IDbCommand
        Return command
    End Function

    ''' <summary>
    '''     Returns the command text unchanged
    ''' </summary>
    ''' <param name="sCommandText">sql string</param>
    ''' <returns>sql string</returns>
    ''' <remarks></remarks>
    Public Function PrepareFunction(ByVal sCommandText As String) As String
        Return sCommandText
    End Function

#End Region

#Region "StripBracket "

    ''' <summary>
    '''     This method is only used when there is a string in StringParameter.  It
    '''     checks for '<' or '>' character(s) and removes them from the string.
    ''' </summary>
    ''' <param name="paramType">string</param>
    ''' <param name="value">value to convert</param>
    ''' <param name="paramName">name of parameter</param>
    ''' <returns>the value, unchanged if the paramName starts with HTML or XML</returns>
    ''' <remarks></remarks>
    Private Function StripBracket(ByVal paramType As DbType, ByVal value As Object, ByVal paramName As String) As Object
        Try
            Dim strValue As Object = value
            ' Removal applies only to the four string DbTypes. It is skipped for names starting
            ' with HTML, @HTML, XML or @XML, compared case-insensitively through
            ' CompareMethod.Text. For example, "@Note" with "a<b>c" becomes "abc", while
            ' "@XmlBody" keeps "<a/>". Or and And are not short-circuiting, so every comparison is
            ' evaluated.
            If (paramType = DbType.AnsiString Or paramType = DbType.AnsiStringFixedLength Or paramType = DbType.String Or paramType = DbType.StringFixedLength) AndAlso (StrComp(Left(paramName, 4), "HTML", CompareMethod.Text) <> 0 And StrComp(Left(paramName, 4), "@XML", CompareMethod.Text) <> 0 And StrComp(Left(paramName, 3), "XML", CompareMethod.Text) <> 0 And StrComp(Left(paramName, 5), "@HTML", CompareMethod.Text) <> 0) Then
                ' A DBNull value becomes an empty string through ToString. A Nothing value throws
                ' here, and that error is rewrapped.
                strValue = strValue.ToString.Replace("<", String.Empty)
                strValue = strValue.ToString.Replace(">", String.Empty)
            End If
            Return strValue
        Catch e As Exception
            Throw New Exception(e.Message, e.InnerException)
        End Try
    End Function

#End Region

#Region "AddParameter "

    ''' <summary>
    '''     Add a parameter to the command
    ''' </summary>
    ''' <param name="command">command objcect</param>
    ''' <param name="paramName">name of perameter</param>
    ''' <param name="paramType">type for the source database</param>
    ''' <returns>IDataParameter</returns>
    ''' <remarks></remarks>
    Public Function AddParameter(ByVal command As IDbCommand, ByVal paramName As String, ByVal paramType As DbType) As IDataParameter
        Dim param As IDataParameter = New SqlClient.SqlParameter()

        Try
            param.ParameterName = paramName
            param.DbType = paramType
            Dim index As Integer, sql As String
            ' Only the exact "SqlClient" provider rewrites the text. For any other value, the
            ' parameter is added and the placeholder is left for positional binding.
            Select Case Provider
                Case "SqlClient"
                    If command.CommandType = CommandType.Text Then
                        sql = command.CommandText

                        ' IndexOf is zero-based and Mid is one-based, so Mid(sql, index + 2)
                        ' starts just after the "?". For example, in "SELECT * FROM T WHERE A=?
                        ' AND B=?" with "@A", index is 24: Left keeps "SELECT * FROM T WHERE A="
                        ' and Mid adds " AND B=?". Each call uses up one placeholder, and a "?"
                        ' inside a string literal counts as a placeholder too.
                        index = sql.IndexOf("?", StringComparison.Ordinal)
                        If (index > -1) Then
                            sql = Left(sql, index) + paramName + Mid(sql, index + 2)
                            command.CommandText = sql
                        End If
                    End If
            End Select
            ' The parameter is added even when no "?" was found, as with stored procedures. In
            ' that case its name must match the procedure's parameter name.
            command.Parameters.Add(param)
            Return param
        Catch e As Exception
            Throw New Exception(e.Message, e.InnerException)
        End Try
    End Function

    ''' <summary>
    '''     add parameter value to database from raw string
    ''' </summary>
    ''' <param name="command">command object</param>
    ''' <param name="paramName">name of parameter to add</param>
    ''' <param name="paramType">type for the parameter</param>
    ''' <param name="value">value of this parameter</param>
    ''' <returns>IDataParameter</returns>
    ''' <remarks>
    '''     Need have a command object and parameters value
    ''' </remarks>

    Public Function AddParameter(ByVal command As IDbCommand, ByVal paramName As String, ByVal paramType As DbType, ByVal value As Object) As IDataParameter
        Dim param As IDataParameter = New SqlClient.SqlParameter()
        Dim oGuid As Guid

        Try
            param.ParameterName = paramName

            ' Only the exact texts "SqlClient" and "OleDB" set Value and DbType. Any other
            ' provider adds a parameter that has a name and nothing else.
            Select Case Provider
                Case "SqlClient"
                    ' Value is assigned before DbType, so the explicit DbType is the one kept
                    ' rather than a type inferred from the value.
                    param.Value = value
                    param.DbType = paramType
                    If command.CommandType = CommandType.Text Then
                        Dim sql As String = command.CommandText
                        Dim index As Integer = sql.IndexOf("?", StringComparison.Ordinal)
                        If (index > -1) Then
                            sql = Left(sql, index) + paramName + Mid(sql, index + 2)
                            command.CommandText = sql
                        End If
                    End If
                ' The OleDB branch still builds a SqlParameter. It does not rewrite placeholders,
                ' so each "?" stays in the text for positional binding.
                Case "OleDB"
                    If paramType = DbType.Guid Then
                        param.DbType = DbType.String
                        If value Is DBNull.Value Then
                            param.Value = value
                        Else
                            ' CType needs a boxed Guid. A Guid given as a string throws
                            ' InvalidCastException, which is rewrapped.
                            oGuid = CType(value, Guid)
                            ' Guid.ToString() uses the default hyphenated format without braces,
                            ' so the braces are added here. A result looks like
                            ' "{XXXXXXXX-XXXX-XXXX-XXXX-XXXXXXXXXXXX}" in upper case and is sent
                            ' as a String.
                            If oGuid.ToString.IndexOf("{", StringComparison.Ordinal) = -1 Then
                                param.Value = "{" & oGuid.ToString.ToUpper & "}"
                            Else
                                param.Value = oGuid.ToString.ToUpper
                            End If
                        End If
                    ElseIf paramType = DbType.Boolean Then
                        param.DbType = DbType.Int32
                        ' The Boolean is sent as Int32 1 or 0. CBool accepts Booleans, numbers and
                        ' "True"/"False" text. A DBNull value throws here.
                        If CBool(value) Then
                            param.Value = 1
                        Else
                            param.Value = 0
                        End If
                    Else
                        param.DbType = paramType
                        param.Value = value
                    End If
            End Select

            command.Parameters.Add(param)

            Return param
        Catch e As Exception
            Throw New Exception(e.Message, e.InnerException)
        End Try

    End Function

    ''' <summary>
    '''     add parameter value to database from raw string
    ''' </summary>
    ''' <param name="command">command object</param>
    ''' <param name="paramName">name of parameter to add</param>
    ''' <param name="paramType">type for the parameter</param>
    ''' <param name="paramSize">number for the size of parameter</param>
    ''' <param name="paramDirection">dirction of value</param>
    ''' <returns>IDataParameter</returns>
    ''' <remarks>
    '''     Need have a command object and parameters value
    ''' </remarks>
    Public Function AddParameter(ByVal command As IDbCommand, ByVal paramName As String, ByVal paramType As DbType, ByVal paramSize As Integer, ByVal paramDirection As ParameterDirection) As IDataParameter
        Dim param As IDataParameter = New SqlClient.SqlParameter()

        Try
            ' The cast to IDbDataParameter is needed to set Size, which IDataParameter lacks. The
            ' cast object and param are the same SqlParameter.
            Dim dbParam As IDbDataParameter = CType(param, IDbDataParameter)
            param.ParameterName = paramName
            param.DbType = paramType
            param.Direction = paramDirection
            ' Size matters mostly for variable-length Output or InputOutput parameters, where it
            ' sets how much of the returned value is kept. No Value is set, so Input parameters
            ' need a value assigned later.
            dbParam.Size = paramSize
            Dim index As Integer, sql As String
            Select Case Provider
                Case "SqlClient"
                    If command.CommandType = CommandType.Text Then
                        sql = command.CommandText

                        index = sql.IndexOf("?", StringComparison.Ordinal)
                        If (index > -1) Then
                            sql = Left(sql, index) + paramName + Mid(sql, index + 2)
                            command.CommandText = sql
                        End If
                    End If
            End Select

            ' Placeholder rewriting follows the same first-"?" rule as the other overloads, so
            ' this parameter must be added in the order its placeholder appears.
            command.Parameters.Add(dbParam)
            Return dbParam
        Catch ex As System.Exception
            Throw New Exception(ex.Message, ex.InnerException)
        End Try
    End Function

#End Region

#Region "BuildParamter"

    ''' <summary>
    '''     Build the requeired parameters string for sql queries 
    ''' </summary>
    ''' <param name="asParameter">arraylist of parameters string</param>
    ''' <returns>queried string</returns>
    ''' <remarks></remarks>
    Public Shared Function BuildParameters(ByVal asParameter As ArrayList) As String
        ' This returns one "?" per list item, separated by commas. Three items give "?,?,?", and
        ' an empty list gives "". A Nothing list throws inside the Try, and unlike most methods
        ' here this returns String.Empty instead of rethrowing.
        Dim Builder As New StringBuilder()
        Dim i As Integer = 0
        Dim j As Integer = 0
        Try
            j = asParameter.Count - 1
            If j >= 0 Then
                Builder.Append("?")
                For i = 1 To j
                    Builder.Append(",?")
                Next
            End If
            Return Builder.ToString()
        Catch e As Exception
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    '''     Build the requeired parameters string for sql queries,
    '''     one "?" placeholder for each comma separated item of the list
    ''' </summary>
    ''' <param name="sParameter">string paramaters</param>
    ''' <returns>queried string</returns>
    ''' <remarks></remarks>
    Public Shared Function BuildParameters(ByVal sParameter As String) As String
        Dim Builder As String = String.Empty
        Dim iCommaIndex As Integer
        Dim sTempParam As String

        ' The Trim runs before the Try, so a Nothing argument throws NullReferenceException to the
        ' caller instead of returning String.Empty.
        sTempParam = sParameter.Trim()
        Try
            ' Only one trailing comma is dropped. For example, "a,b," becomes "a,b" and then
            ' "?,?". Empty inner items still count, so "a,,b" gives "?,?,?". "a,," keeps one
            ' trailing comma and gives "?,".
            If Microsoft.VisualBasic.Right(sTempParam, 1) = "," Then
                sTempParam = Microsoft.VisualBasic.Left(sTempParam, sTempParam.Length - 1)
            End If
            iCommaIndex = InStr(sTempParam, ",")

            ' Text with no commas gives a single "?". Empty or all-blank text gives "".
            If iCommaIndex = 0 And sTempParam.Length > 0 Then
                Builder = "?"
            End If

            ' Each pass adds "?," for the item before the comma and moves past it. A final "?" is
            ' added only when text remains after the last comma. For "a,b": the first pass adds
            ' "?," and leaves "b", and with no comma left it adds "?", giving "?,?".
            Do While iCommaIndex > 0
                Builder = Builder + "?,"
                sTempParam = Microsoft.VisualBasic.Mid(sTempParam, iCommaIndex + 1)
                iCommaIndex = InStr(sTempParam, ",")
                If iCommaIndex = 0 AndAlso sTempParam.Length > 0 Then
                    Builder = Builder + "?"
                End If
            Loop

            Return Builder
        Catch e As Exception
            Return String.Empty
        End Try
    End Function

	''' <summary>
    '''Appends requeired parameters to list
    ''' </summary>
    ''' <param name="sParameters">Parameter List</param>
    ''' <param name="oDbType">DbType of the parameters</param>
    ''' <param name="sDelimeter">delimeter, default is comma</param>
    ''' <param name="sFieldName">field name, default name will be used if this is empty</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function AppendParameters(ByVal sParameters As String, Optional ByVal oDbType As DbType = DbType.Guid, Optional ByVal sDelimeter As Char = ","c, Optional ByVal sFieldName As String = "") As ArrayList
        Dim sTempParam As String
        Dim i As Integer = 0
        Dim sFieldNameUsed As String = "@FIELD_"
        Dim asParams As ArrayList = New ArrayList()


        ' The Trim is outside the Try, so Nothing throws uncaught. An empty string still gives one
        ' empty item after Split, and that item fails for every type except String.
        sTempParam = sParameters.Trim
        If sFieldName.Length > 0 Then 'apply if the field name is not empty
            sFieldNameUsed = sFieldName
        End If
        Try
            ' Only a trailing comma is dropped, even when sDelimeter is another character. For
            ' example, "1;2;" with ';' keeps an empty last item, and converting that item to a
            ' number fails.
            If Microsoft.VisualBasic.Right(sTempParam, 1) = "," Then
                sTempParam = Microsoft.VisualBasic.Left(sTempParam, sTempParam.Length - 1)
            End If

            Dim asValueItems As String() = sTempParam.Split(sDelimeter)

            ' Each item gets the name sFieldNameUsed plus its zero-based position, such as
            ' "@FIELD_0", "@FIELD_1", matching BuildParameters' placeholders in count and order.
            ' Single quotes are removed first, so "'42'" becomes "42". A DbType outside the listed
            ' cases adds nothing but still advances i.
            For Each sItem As String In asValueItems
                Select Case oDbType
                    Case System.Data.DbType.Guid
                        asParams.Add(New CPDBParameter(sFieldNameUsed & CStr(i), oDbType, New Guid(sItem.Replace("'", String.Empty))))
                    Case System.Data.DbType.String
                        asParams.Add(New CPDBParameter(sFieldNameUsed & CStr(i), oDbType, sItem.Replace("'", String.Empty)))
                    Case System.Data.DbType.Int16
                        asParams.Add(New CPDBParameter(sFieldNameUsed & CStr(i), oDbType, CType(sItem.Replace("'", String.Empty), Int16)))
                    Case System.Data.DbType.Int32
                        asParams.Add(New CPDBParameter(sFieldNameUsed & CStr(i), oDbType, CType(sItem.Replace("'", String.Empty), Int32)))
                    Case System.Data.DbType.Int64
                        asParams.Add(New CPDBParameter(sFieldNameUsed & CStr(i), oDbType, CType(sItem.Replace("'", String.Empty), Int64)))
                    Case System.Data.DbType.Boolean
                        ' Boolean items become Int32 values, so text such as "1" or "0" gives 1 or
                        ' 0.
                        asParams.Add(New CPDBParameter(sFieldNameUsed & CStr(i), oDbType, CType(sItem.Replace("'", String.Empty), Int32)))
                    Case System.Data.DbType.Decimal
                        asParams.Add(New CPDBParameter(sFieldNameUsed & CStr(i), oDbType, CType(sItem.Replace("'", String.Empty), Decimal)))
                    Case System.Data.DbType.Date
                        ' Date and DateTime text is converted by Visual Basic's CType, which
                        ' follows the current culture, so the same text can give different dates
                        ' on differently configured machines.
                        asParams.Add(New CPDBParameter(sFieldNameUsed & CStr(i), oDbType, CType(sItem.Replace("'", String.Empty), Date)))
                    Case System.Data.DbType.DateTime
                        asParams.Add(New CPDBParameter(sFieldNameUsed & CStr(i), oDbType, CType(sItem.Replace("'", String.Empty), Date)))
                End Select
                i += 1
            Next

            Return asParams
            
        Catch ex As System.Exception
            Throw New Exception(ex.Message, ex.InnerException)
        End Try

    End Function


    ''' <summary>
    '''Appends requeired parameters to list
    ''' </summary>
    ''' <param name="asParameters">arraylist of ID's</param>
    ''' <param name="oDbType">DbType of the parameters</param>
    ''' <param name="sFieldName">field name, default name will be used if this is empty</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function AppendParameters(ByVal asParameters As ArrayList, Optional ByVal oDbType As DbType = DbType.Guid, Optional ByVal sFieldName As String = "") As ArrayList
        Dim sFieldNameUsed As String = "@FIELD_"
        Dim asParams As ArrayList = New ArrayList()
        Dim iIndex = 0

        Try
            If sFieldName.Length > 0 Then 'apply if the field name is not empty
                sFieldNameUsed = sFieldName
            End If

            ' Each item is converted through its ToString text. Guid and numeric objects therefore
            ' round-trip through text before conversion, and a Nothing item throws, which is
            ' rewrapped.
            For iIndex = 0 To asParameters.Count - 1
                Select Case oDbType
                    Case System.Data.DbType.Guid
                        ' New Guid accepts the usual text forms, with or without braces. Any other
                        ' text throws FormatException, which is rewrapped and stops the whole
                        ' list.
                        asParams.Add(New CPDBParameter(sFieldNameUsed & CStr(iIndex), oDbType, New Guid(asParameters.Item(iIndex).ToString().Replace("'", String.Empty))))
                    Case System.Data.DbType.String
                        asParams.Add(New CPDBParameter(sFieldNameUsed & CStr(iIndex), oDbType, asParameters.Item(iIndex).ToString().Replace("'", String.Empty)))
                    Case System.Data.DbType.Int16
                        asParams.Add(New CPDBParameter(sFieldNameUsed & CStr(iIndex), oDbType, CType(asParameters.Item(iIndex).ToString().Replace("'", String.Empty), Int16)))
                    Case System.Data.DbType.Int32
                        asParams.Add(New CPDBParameter(sFieldNameUsed & CStr(iIndex), oDbType, CType(asParameters.Item(iIndex).ToString().Replace("'", String.Empty), Int32)))
                    Case System.Data.DbType.Int64
                        asParams.Add(New CPDBParameter(sFieldNameUsed & CStr(iIndex), oDbType, CType(asParameters.Item(iIndex).ToString().Replace("'", String.Empty), Int64)))
                    Case System.Data.DbType.Boolean
                        asParams.Add(New CPDBParameter(sFieldNameUsed & CStr(iIndex), oDbType, CType(asParameters.Item(iIndex).ToString().Replace("'", String.Empty), Int32)))
                    Case System.Data.DbType.Decimal
                        asParams.Add(New CPDBParameter(sFieldNameUsed & CStr(iIndex), oDbType, CType(asParameters.Item(iIndex).ToString().Replace("'", String.Empty), Decimal)))
                    Case System.Data.DbType.Date
                        asParams.Add(New CPDBParameter(sFieldNameUsed & CStr(iIndex), oDbType, CType(asParameters.Item(iIndex).ToString().Replace("'", String.Empty), Date)))
                    Case System.Data.DbType.DateTime
                        asParams.Add(New CPDBParameter(sFieldNameUsed & CStr(iIndex), oDbType, CType(asParameters.Item(iIndex).ToString().Replace("'", String.Empty), Date)))
                End Select
            Next

            Return asParams
        Catch ex As System.Exception
            Throw New Exception(ex.Message, ex.InnerException)
        End Try

    End Function

    ''' <summary>
    '''Appends requeired parameters to IDbCommand object
    ''' </summary>
    ''' <param name="asParameters">arraylist of ID's</param>
    ''' <param name="oCommand">command object</param>
    ''' <param name="oDbType">DbType of the parameters</param>
    ''' <param name="sFieldName">field name, default name will be used if this is empty</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function AppendParameters(ByVal asParameters As ArrayList, ByVal oCommand As IDbCommand, Optional ByVal oDbType As DbType = DbType.Guid, Optional ByVal sFieldName As String = "") As Boolean
        ' A new default factory is used, so AddParameter always takes its SqlClient branch
        ' whatever the caller's provider. Paired with BuildParameters, "SELECT * FROM T WHERE ID
        ' IN (" & BuildParameters(list) & ")" followed by this call turns "(?,?)" into
        ' "(@FIELD_0,@FIELD_1)", one placeholder per item in order.
        Dim factory As New CPProviderFactory()
        Dim iIndex = 0
        Dim sFieldNameUsed As String = "@FIELD_"


        Try
            If sFieldName.Length > 0 Then 'apply if the field name is not empty
                sFieldNameUsed = sFieldName
            End If

            For iIndex = 0 To asParameters.Count - 1
                Select Case oDbType
                    Case System.Data.DbType.Guid
                        factory.AddParameter(oCommand, sFieldNameUsed & CStr(iIndex), oDbType, New Guid(asParameters.Item(iIndex).ToString().Replace("'", String.Empty)))
                    Case System.Data.DbType.String
                        factory.AddParameter(oCommand, sFieldNameUsed & CStr(iIndex), oDbType, asParameters.Item(iIndex).ToString().Replace("'", String.Empty))
                    Case System.Data.DbType.Int16
                        factory.AddParameter(oCommand, sFieldNameUsed & CStr(iIndex), oDbType, CType(asParameters.Item(iIndex).ToString().Replace("'", String.Empty), Int16))
                    Case System.Data.DbType.Int32
                        factory.AddParameter(oCommand, sFieldNameUsed & CStr(iIndex), oDbType, CType(asParameters.Item(iIndex).ToString().Replace("'", String.Empty), Int32))
                    Case System.Data.DbType.Int64
                        factory.AddParameter(oCommand, sFieldNameUsed & CStr(iIndex), oDbType, CType(asParameters.Item(iIndex).ToString().Replace("'", String.Empty), Int64))
                    Case System.Data.DbType.Boolean
                        factory.AddParameter(oCommand, sFieldNameUsed & CStr(iIndex), oDbType, CType(asParameters.Item(iIndex).ToString().Replace("'", String.Empty), Int32))
                    Case System.Data.DbType.Decimal
                        factory.AddParameter(oCommand, sFieldNameUsed & CStr(iIndex), oDbType, CType(asParameters.Item(iIndex).ToString().Replace("'", String.Empty), Decimal))
                    Case System.Data.DbType.Date
                        factory.AddParameter(oCommand, sFieldNameUsed & CStr(iIndex), oDbType, CType(asParameters.Item(iIndex).ToString().Replace("'", String.Empty), Date))
                    Case System.Data.DbType.DateTime
                        factory.AddParameter(oCommand, sFieldNameUsed & CStr(iIndex), oDbType, CType(asParameters.Item(iIndex).ToString().Replace("'", String.Empty), Date))
                End Select
            Next

            ' True is the only value returned. Any conversion or command failure throws instead of
            ' returning False.
            Return True
        Catch ex As System.Exception
            Throw New Exception(ex.Message, ex.InnerException)
        End Try

    End Function
	
    ''' <summary>
    '''Appends requeired parameters to IDbCommand object
    ''' </summary>
    ''' <param name="sParameters">Parameter List</param>
    ''' <param name="oCommand">command object</param>
    ''' <param name="sDelimeter">delimeter, default is comma</param>
    ''' <param name="oDbType">DbType of the parameters</param>
    ''' <param name="sFieldName">field name, default name will be used if this is empty</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function AppendParameters(ByVal sParameters As String, ByVal oCommand As IDbCommand, Optional ByVal oDbType As DbType = DbType.Guid, Optional ByVal sDelimeter As Char = ","c, Optional ByVal sFieldName As String = "") As Boolean
        ' In this overload oDbType comes before sDelimeter, while the ArrayList-returning string
        ' overload takes sDelimeter first. Positional callers must follow each signature's own
        ' order.
        Dim factory As New CPProviderFactory()
        Dim sTempParam As String = sParameters.Trim()
        Dim i As Integer = 0
        Dim sFieldNameUsed As String = "@FIELD_"
        If sFieldName.Length > 0 Then 'apply if the field name is not empty
            sFieldNameUsed = sFieldName
        End If

        Try
            ' As in the other string overload, only a trailing comma is dropped, and items are
            ' then split on sDelimeter.
            If Microsoft.VisualBasic.Right(sTempParam, 1) = "," Then
                sTempParam = Microsoft.VisualBasic.Left(sTempParam, sTempParam.Length - 1)
            End If

            Dim asValueItems As String() = sTempParam.Split(sDelimeter)

            For Each sItem As String In asValueItems
                Select Case oDbType
                    Case System.Data.DbType.Guid
                        ' AddParameter on the default factory replaces the next "?" in a text
                        ' command with "@FIELD_n", so item i fills placeholder i.
                        factory.AddParameter(oCommand, sFieldNameUsed & CStr(i), oDbType, New Guid(sItem.Replace("'", String.Empty)))
                    Case System.Data.DbType.String
                        factory.AddParameter(oCommand, sFieldNameUsed & CStr(i), oDbType, sItem.Replace("'", String.Empty))
                    Case System.Data.DbType.Int16
                        factory.AddParameter(oCommand, sFieldNameUsed & CStr(i), oDbType, CType(sItem.Replace("'", String.Empty), Int16))
                    Case System.Data.DbType.Int32
                        factory.AddParameter(oCommand, sFieldNameUsed & CStr(i), oDbType, CType(sItem.Replace("'", String.Empty), Int32))
                    Case System.Data.DbType.Int64
                        factory.AddParameter(oCommand, sFieldNameUsed & CStr(i), oDbType, CType(sItem.Replace("'", String.Empty), Int64))
                    Case System.Data.DbType.Boolean
                        factory.AddParameter(oCommand, sFieldNameUsed & CStr(i), oDbType, CType(sItem.Replace("'", String.Empty), Int32))
                    Case System.Data.DbType.Decimal
                        factory.AddParameter(oCommand, sFieldNameUsed & CStr(i), oDbType, CType(sItem.Replace("'", String.Empty), Decimal))
                    Case System.Data.DbType.Date
                        factory.AddParameter(oCommand, sFieldNameUsed & CStr(i), oDbType, CType(sItem.Replace("'", String.Empty), Date))
                    Case System.Data.DbType.DateTime
                        factory.AddParameter(oCommand, sFieldNameUsed & CStr(i), oDbType, CType(sItem.Replace("'", String.Empty), Date))
                End Select
                i += 1
            Next

            Return True
        Catch ex As System.Exception
            Throw New Exception(ex.Message, ex.InnerException)
        End Try
    End Function
#End Region

#Region "CommandBuilder "

    ''' <summary>
    '''     create a command builder for the provider
    ''' </summary>
    ''' <returns>the command builder for SqlClient, otherwise Nothing</returns>
    ''' <remarks></remarks>
    Public Function CreateCommandBuilder() As Object
        ' Provider matching is case-sensitive, so any value other than "SqlClient" returns
        ' Nothing. Square-bracket quoting makes generated statements quote table and column names,
        ' such as names with spaces or keywords.
        Select Case _provider
            Case "SqlClient"
                Dim commandBuilder As New SqlClient.SqlCommandBuilder()
                commandBuilder.QuotePrefix = "["
                commandBuilder.QuoteSuffix = "]"
                Return commandBuilder

            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    '''create command builder for update the data to database 
    ''' </summary>
    ''' <param name="oAdapter">IDataAdapter</param>
    ''' <returns>return commandbuilder to user for update database</returns>
    ''' <remarks></remarks>
    Public Function CreateCommandBuilder(ByVal oAdapter As IDataAdapter) As Object
        Select Case _provider
            Case "SqlClient"
                ' Building the SqlCommandBuilder with the adapter registers it, so the adapter's
                ' Update generates insert, update and delete commands. Callers may discard the
                ' returned object, as CPInsertUpdateDB does. An adapter that is not a
                ' SqlDataAdapter throws InvalidCastException.
                Dim commandBuilder As New SqlClient.SqlCommandBuilder(CType(oAdapter, SqlClient.SqlDataAdapter))
                commandBuilder.QuotePrefix = "["
                commandBuilder.QuoteSuffix = "]"
                Return commandBuilder

            Case Else
                Return Nothing
        End Select
    End Function

#End Region

#Region "Prepare SQLStatement "

    ''' <summary>
    '''this method is the convert sql string to provider used sql string
    '''replace "||" with "+" and removes Oracle function name "UPPER" 
    ''' </summary>
    ''' <param name="sSQLText">sql string converted</param>
    ''' <returns>sql string</returns>
    ''' <remarks></remarks>
    Public Function PrepareSQLStatement(ByVal sSQLText As String) As String
        Dim sSQL As String = sSQLText
        Select Case Provider
            Case "SqlClient"
                ' Every "||" becomes "+", including any inside string literals. For example, "A ||
                ' B" becomes "A + B".
                If InStr(sSQL.ToUpper, "||") > 0 Then
                    sSQL = sSQL.Replace("||", "+")
                End If

                If InStr(sSQL.ToUpper, "UPPER") > 0 Then
                    ' Only the word UPPER followed by an opening bracket is removed, in any case.
                    ' "UPPER(Name)" becomes "(Name)"; identifiers that merely contain those
                    ' letters are kept.
                    sSQL = System.Text.RegularExpressions.Regex.Replace(sSQL, "\bUPPER(?=\s*\()", String.Empty, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                End If
        End Select
        ' Text for any provider other than the exact "SqlClient" is returned unchanged.
        Return sSQL
    End Function

    ''' <summary>
    '''     Format the datetime to SQL query string 
    ''' </summary>
    ''' <param name="dtDate">dtDate to be converted</param>
    ''' <returns>date string</returns>
    ''' <remarks></remarks>
    Public Function DBDateSearch(ByVal dtDate As DateTime) As String
        ' dtDate.ToString uses the current culture's format, so the quoted literal depends on
        ' machine settings. For example, the same date may appear with day first or month first.
        DBDateSearch = "'" + dtDate.ToString + "'"
    End Function

#End Region


    ''' <summary>
    ''' Function to populate GUID
    ''' </summary>
    ''' <param name="oVal">guid</param>
    ''' <returns>string</returns>
    ''' <remarks></remarks>
    Public Function GetCPGuid(ByVal oVal As Object) As String
        Dim oGuid As Guid

        ' Nothing and blank strings give "" for every provider.
        If oVal Is Nothing Then
            Return String.Empty
        End If

        If oVal.GetType().ToString() = "System.String" AndAlso oVal.ToString().Trim().Length = 0 Then
            Return String.Empty
        End If

        Select Case _provider
            Case "SqlClient"
                ' The SqlClient branch requires a boxed Guid. A non-empty string or any other type
                ' throws InvalidCastException here. Guid.Empty gives "", and any other Guid gives
                ' "{UPPER-CASE-TEXT}".
                oGuid = CType(oVal, Guid)
                If oGuid.CompareTo(Guid.Empty) = 0 Then
                    Return String.Empty
                Else
                    Return "{" & oGuid.ToString().ToUpper() & "}"
                End If


            Case Else
                ' For other providers, a Guid gets braces and upper case, and any other value is
                ' returned through CStr unchanged.
                If oVal.GetType().ToString() = "System.Guid" Then
                    Return "{" & oVal.ToString().ToUpper() & "}"
                Else
                    Return CStr(oVal)
                End If
        End Select
    End Function

    ''' <summary>
    ''' This opens its own connection from the "Provider" and "SQLSettings" appSettings. It returns
    ''' the schema table, which has one row per column with entries such as ColumnName, ColumnSize
    ''' and ProviderType. CPInsertUpdateDB uses this table to build and bind its OleDb statements.
    ''' </summary>
    Public Shared Function GetTableSchema(ByVal TableName As String) As DataTable
        Dim factory As CPProviderFactory = New CPProviderFactory(System.Configuration.ConfigurationManager.AppSettings("Provider"))
        Dim connect As String = System.Configuration.ConfigurationManager.AppSettings("SQLSettings")
        Dim conn As IDbConnection

        conn = factory.CreateConnection(connect)
        Dim command As IDbCommand = Nothing
        Try
            conn.Open()
            ' The table name is concatenated into the text, not parameterised. SchemaOnly below
            ' returns column metadata without reading rows.
            command = factory.CreateCommand("select * from " & TableName, conn)
            Dim dr As IDataReader = command.ExecuteReader(CommandBehavior.SchemaOnly)
            Dim dt As DataTable = dr.GetSchemaTable
            dr.Close()
            Return dt
        Finally
            ' The command is disposed and the connection closed in Finally, so both happen even
            ' when the query or schema read fails.
            If command IsNot Nothing Then command.Dispose()
            conn.Close()
            conn = Nothing
        End Try
    End Function

#Region "XmlToCmdParameters"
    ''' <summary>
    ''' Each &lt;param&gt; element anywhere in the XML becomes a parameter created by oCommand
    ''' itself, added in document order. A name attribute is required, and a missing one throws
    ''' NullReferenceException. The type defaults to String and the direction to Input. Values come
    ''' from the element's trimmed text, and a failed conversion gives DBNull instead of an error.
    ''' </summary>
    Public Sub XmlToCmdParameters(ByRef oCommand As IDbCommand, ByVal sxmlParam As String)
        ' The method converts a XML parameters list into a list of command parameters.
        ' sxmlParam - ByVal - The XML parameter list. 
        Dim p As IDataParameter
        Dim doc As XmlDocument
        Dim c As Integer

        ' In Visual Basic, Nothing compares equal to "", so a Nothing argument also exits without
        ' touching the command.
        If sxmlParam = "" Then Exit Sub

        doc = New XmlDocument()
        ' With no resolver, loading the XML does not fetch external DTDs or entities.
        doc.XmlResolver = Nothing
        doc.LoadXml(sxmlParam)

        If doc Is Nothing Then
            Return
        Else
            If doc.HasChildNodes() = False Then
                Return
            End If
        End If

        With doc.SelectNodes("//param")
            If .Count > 0 Then
                For c = 0 To .Count - 1
                    p = oCommand.CreateParameter()
                    With .Item(c)
                        p.ParameterName = .Attributes("name").InnerText
                        If .Attributes("type") Is Nothing Then
                            p.DbType = DbType.String
                        Else
                            ' Type names are compared in lower case. An unlisted name, such as
                            ' "int64", leaves the DbType the parameter was created with.
                            Select Case Microsoft.VisualBasic.LCase(.Attributes("type").InnerText)
                                Case "boolean" : p.DbType = DbType.Boolean
                                Case "byte" : p.DbType = DbType.Byte
                                Case "currency" : p.DbType = DbType.Currency
                                Case "date" : p.DbType = DbType.Date
                                Case "datetime" : p.DbType = DbType.DateTime
                                Case "decimal" : p.DbType = DbType.Decimal
                                Case "double" : p.DbType = DbType.Double
                                Case "guid" : p.DbType = DbType.Guid
                                Case "int" : p.DbType = DbType.Int32
                                Case "object" : p.DbType = DbType.Object
                                Case "string" : p.DbType = DbType.String
                                Case "stringfixedlength" : p.DbType = DbType.StringFixedLength
                            End Select
                        End If

                        If .Attributes("direction") Is Nothing Then
                            p.Direction = ParameterDirection.Input
                        Else
                            ' An unrecognised direction, like a missing one, falls back to Input.
                            Select Case Microsoft.VisualBasic.LCase(.Attributes("direction").InnerText)
                                Case "input" : p.Direction = ParameterDirection.Input
                                Case "inputoutput" : p.Direction = ParameterDirection.InputOutput
                                Case "output" : p.Direction = ParameterDirection.Output
                                Case "returnvalue" : p.Direction = ParameterDirection.ReturnValue
                                Case Else : p.Direction = ParameterDirection.Input
                            End Select
                        End If

                        Try
                            ' Output and ReturnValue parameters get no value, because the database
                            ' supplies it.
                            If p.Direction <> ParameterDirection.Output And p.Direction <> ParameterDirection.ReturnValue Then
                                ' Trimming writes back into the local XmlDocument only. For
                                ' example, " 42 " becomes "42" before conversion.
                                .InnerText = Trim(.InnerText)
                                Select Case p.DbType
                                    Case DbType.Boolean : p.Value = CType(.InnerText, Boolean)
                                    Case DbType.Byte : p.Value = CType(.InnerText, Byte)
                                    Case DbType.Currency : p.Value = CType(.InnerText, Decimal)
                                    Case DbType.Date : p.Value = CType(.InnerText, Date)
                                    Case DbType.DateTime : p.Value = CType(.InnerText, Date)
                                    Case DbType.Decimal : p.Value = CType(.InnerText, Decimal)
                                    Case DbType.Double : p.Value = CType(.InnerText, Double)
                                    Case DbType.Guid
                                        ' Only a 36-character hyphenated Guid gets braces,
                                        ' becoming 38 characters. A 38-character value is kept.
                                        ' Any other length, including empty, is cleared and gives
                                        ' DBNull. A 38-character value that New Guid cannot parse
                                        ' throws, and the catch also turns it into DBNull.
                                        Select Case .InnerText.Length
                                            Case 36 : .InnerText = "{" & .InnerText & "}"
                                            Case 38
                                            Case Else : .InnerText = ""
                                        End Select
                                        If .InnerText.Length = 38 Then
                                            p.Value = New Guid(.InnerText)
                                        Else
                                            p.Value = DBNull.Value
                                        End If
                                    Case DbType.Int16 : p.Value = CType(.InnerText, Int32)
                                    Case DbType.Int32 : p.Value = CType(.InnerText, Int32)
                                    Case DbType.SByte : p.Value = CType(.InnerText, Int16)
                                    Case DbType.Single : p.Value = CType(.InnerText, Single)
                                    Case DbType.String : p.Value = .InnerText
                                    Case Else : p.Value = .InnerText
                                End Select
                            End If
                        Catch ex As Exception
                            ' Any conversion failure gives DBNull without reporting an error. For
                            ' example, type="int" with text "abc" sends a null.
                            p.Value = DBNull.Value
                        End Try
                    End With

                    oCommand.Parameters.Add(p)
                Next c
            End If
        End With
    End Sub
#End Region

#Region "InsertUpdateDB"

    ''' <summary>
    ''' Collects column values with AddParameters and table and key settings through write-only
    ''' properties. UpdateToDB then writes one existing row through either a SqlClient adapter path
    ''' or an OleDb-style "?" statement. Values are keyed by upper-case column name, so matching
    ''' against table columns ignores case.
    ''' </summary>
    Public Class CPInsertUpdateDB
        Private _oParams As New Hashtable()
        Private _sTableName As String = ""
        Private _sPrimaryColumnName As String = ""
        ''' <summary>
        ''' This value is formatted by GetCPGuid or CType(…, String), depending on _iPrimaryKeyType,
        ''' before it is used in the WHERE clause.
        ''' </summary>
        Private _oPrimaryKeyValue As Object
        ''' <summary>
        ''' This defaults to Guid, so a text key needs PrimaryKeyType set to Varchar before
        ''' UpdateToDB.
        ''' </summary>
        Private _iPrimaryKeyType As PrimaryKeyTypeCode = PrimaryKeyTypeCode.Guid
        Public Enum PrimaryKeyTypeCode
            Guid = 0
            Varchar = 1
        End Enum

        ''' <summary>
        ''' which type,Varchar or Guid, is the primary key
        ''' </summary>
        ''' <remarks></remarks>
        Public WriteOnly Property PrimaryKeyType() As PrimaryKeyTypeCode
            Set(ByVal value As PrimaryKeyTypeCode)
                ' The property is write-only. The update methods read the value only when they
                ' build the key string.
                _iPrimaryKeyType = value
            End Set
        End Property


        ''' <summary>
        ''' value for the primary key
        ''' </summary>
        ''' <remarks></remarks>
        Public WriteOnly Property PrimaryKeyValue() As Object
            Set(ByVal Value As Object)
                ' This must be set before UpdateToDB. With the Guid key type, Nothing or
                ' Guid.Empty gives an empty key string.
                _oPrimaryKeyValue = Value
            End Set
        End Property


        ''' <summary>
        ''' Which field as primary Column
        ''' </summary>
        ''' <remarks></remarks>
        Public WriteOnly Property PrimaryColumnName() As String
            Set(ByVal Value As String)
                ' The column name is concatenated into the WHERE clause as given.
                _sPrimaryColumnName = Value
            End Set
        End Property

        ''' <summary>
        ''' Which table 
        ''' </summary>
        ''' <remarks></remarks>
        Public WriteOnly Property TableName() As String
            Set(ByVal Value As String)
                ' The table name is concatenated into SELECT, UPDATE and INSERT text as given. An
                ' empty name is rejected only by the SqlClient update path.
                _sTableName = Value
            End Set
        End Property

        ''' <summary>
        ''' Column name is the field of table, the value is which we want to insert into DB
        ''' </summary>
        ''' <param name="ColumnName">Column name</param>
        ''' <param name="o">value</param>
        ''' <remarks></remarks>
        Public Sub AddParameters(ByVal ColumnName As String, ByVal o As Object)
            ' Keys are upper-cased, and Hashtable.Add rejects duplicates. Adding "Id" and then
            ' "ID" throws ArgumentException, because both become "ID". A Nothing column name
            ' throws NullReferenceException.
            _oParams.Add(ColumnName.ToUpper(), o)
        End Sub

        ''' <summary>
        ''' Execute the Update 
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub UpdateToDB()

            ' The setting is upper-cased, so any casing of "SqlClient" selects the adapter path,
            ' and every other value selects the OleDb path. A missing "Provider" setting throws
            ' NullReferenceException here.
            If System.Configuration.ConfigurationManager.AppSettings("Provider").ToUpper() = "SQLCLIENT" Then
                UpdateToDBBySqlClient()
            Else
                UpdateToDBByOleDb()
            End If
        End Sub


        ''' <summary>
        ''' Insert data into Table
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub InsertToDBBySqlClient()
            ' Loads the whole table with SELECT *, appends one row built from _oParams, and lets
            ' the command builder generate the INSERT. DataRow lookup by column name ignores case,
            ' so the upper-case keys still match.
            Dim Provider = New CPProviderFactory(System.Configuration.ConfigurationManager.AppSettings("Provider"))
            Dim connect As String = System.Configuration.ConfigurationManager.AppSettings("SQLSettings")
            Dim conn As IDbConnection = Nothing
            Dim adapter As IDataAdapter
            Dim ds As New DataSet
            Dim NewRow As DataRow
            Dim ss As String = String.Empty


            If _sTableName.Length < 0 Then
                Throw New Exception("TableName must be specific.")
            Else
                Try
                    conn = Provider.CreateConnection(connect)
                    conn.Open()
                    adapter = Provider.CreateDataAdapter("SELECT * FROM " & _sTableName, conn)
                    ' AddWithKey loads primary-key information into the DataSet along with the
                    ' columns.
                    adapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
                    ' The returned builder is discarded. Registration with the adapter is what
                    ' lets Update generate the INSERT.
                    Provider.CreateCommandBuilder(adapter)
                    adapter.Fill(ds)

                    'Add a record
                    NewRow = ds.Tables(0).NewRow()
                    For Each ss In _oParams.Keys
                        ' A key that is not a column of the table throws ArgumentException from
                        ' the DataRow indexer, and nothing is written.
                        NewRow(ss) = _oParams.Item(ss)
                    Next

                    ds.Tables(0).Rows.Add(NewRow)
                    ' Update sends only rows whose state changed, which here is the single added
                    ' row.
                    adapter.Update(ds)
                Catch e As Exception
                    Throw New Exception(e.Message, e.InnerException)
                Finally
                    NewRow = Nothing
                    ds = Nothing
                    adapter = Nothing
                    conn.Close()
                    conn = Nothing
                    Provider = Nothing
                End Try
            End If
        End Sub


        ''' <summary>
        ''' Execute the Insert 
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub InsertToDBByOleDb()
            Dim DataSchemaTable As DataTable
            Dim sStatement As String = String.Empty
            Dim i As Integer
            Dim Provider = New CPProviderFactory(System.Configuration.ConfigurationManager.AppSettings("Provider"))
            Dim connect As String = System.Configuration.ConfigurationManager.AppSettings("SQLSettings")
            Dim conn As IDbConnection = Nothing
            Dim command As OleDb.OleDbCommand
            Dim ss As String = String.Empty
            ' The schema is read on a separate connection opened and closed by GetTableSchema,
            ' before this method opens its own.
            DataSchemaTable = CPProviderFactory.GetTableSchema(_sTableName)

            ' The INSERT lists every schema column with one "?" each, so the loop below must add
            ' exactly one parameter per schema row, in the same order.
            sStatement = GetInsertSql(_sTableName, DataSchemaTable)

            conn = Provider.CreateConnection(connect)
            conn.Open()
            command = Provider.CreateCommand(sStatement, conn)
            Try
                ' This walks the schema rows in the same order GetInsertSql used. "?" placeholders
                ' are matched by position, so a different order would bind values to the wrong
                ' columns.
                For i = 0 To DataSchemaTable.Rows.Count - 1
                    ss = DataSchemaTable.Rows(i).Item("ColumnName").ToString.ToUpper()
                    If _oParams.ContainsKey(ss) Then
                        ' In this branch the stored value is treated as a Boolean condition and
                        ' sent as 1 or 0.
                        If CType(DataSchemaTable.Rows(i).Item("ProviderType"), Integer) = 131 Then
                            'Boolean
                            If _oParams.Item(ss) Then
                                command.Parameters.Add("@" + ss, CType(DataSchemaTable.Rows(i).Item("ProviderType"), OleDb.OleDbType), CType(DataSchemaTable.Rows(i).Item("ColumnSize"), Integer)).Value = 1
                            Else
                                command.Parameters.Add("@" + ss, CType(DataSchemaTable.Rows(i).Item("ProviderType"), OleDb.OleDbType), CType(DataSchemaTable.Rows(i).Item("ColumnSize"), Integer)).Value = 0
                            End If
                        ElseIf CType(DataSchemaTable.Rows(i).Item("ProviderType"), Integer) = 130 Then
                            'Guid
                            If _oParams.Item(ss).GetType().ToString() = "System.DBNull" Then
                                command.Parameters.Add("@" + ss, CType(DataSchemaTable.Rows(i).Item("ProviderType"), OleDb.OleDbType), CType(DataSchemaTable.Rows(i).Item("ColumnSize"), Integer)).Value = _oParams.Item(ss)
                            Else
                                command.Parameters.Add("@" + ss, CType(DataSchemaTable.Rows(i).Item("ProviderType"), OleDb.OleDbType), CType(DataSchemaTable.Rows(i).Item("ColumnSize"), Integer)).Value = Provider.GetCPGuid(_oParams.Item(ss))
                            End If
                        Else
                            command.Parameters.Add("@" + ss, CType(DataSchemaTable.Rows(i).Item("ProviderType"), OleDb.OleDbType), CType(DataSchemaTable.Rows(i).Item("ColumnSize"), Integer)).Value = _oParams.Item(ss)
                        End If
                    Else
                        ' Columns with no supplied value are bound to DBNull. This keeps the
                        ' parameter count equal to the placeholder count.
                        command.Parameters.Add("@" + ss, CType(DataSchemaTable.Rows(i).Item("ProviderType"), OleDb.OleDbType), CType(DataSchemaTable.Rows(i).Item("ColumnSize"), Integer)).Value = DBNull.Value
                    End If
                Next

                command.ExecuteNonQuery()

            Catch e As Exception
                Throw New Exception(e.Message, e.InnerException)
            Finally
                command.Dispose()
                conn.Close()
                command = Nothing
                conn = Nothing
                Provider = Nothing
            End Try
        End Sub


        ''' <summary>
        ''' Update data to table
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub UpdateToDBBySqlClient()
            ' The factory is always "SqlClient" here, whatever the configured provider, so the
            ' command, parameter and builder all take their SqlClient branches.
            Dim Provider = New CPProviderFactory("SqlClient")
            Dim connect As String = System.Configuration.ConfigurationManager.AppSettings("SQLSettings")
            Dim conn As IDbConnection = Nothing
            Dim adapter As IDataAdapter
            Dim command As IDbCommand
            Dim ds As New DataSet
            Dim NewRow As DataRow
            Dim ss As String = String.Empty
            Dim PrimaryKeyString As String = String.Empty

            ' An empty table name is rejected before any connection is opened.
            If _sTableName.Length = 0 Then
                Throw New Exception("TableName must be specific.")
            Else
                Try
                    Select Case _iPrimaryKeyType
                        Case PrimaryKeyTypeCode.Guid
                            ' A Guid key becomes "{UPPER-CASE-TEXT}" and is sent as a String
                            ' parameter. A Nothing or empty key gives "", which selects only rows
                            ' whose key is empty.
                            PrimaryKeyString = Provider.GetCPGuid(_oPrimaryKeyValue)
                        Case PrimaryKeyTypeCode.Varchar
                            PrimaryKeyString = CType(_oPrimaryKeyValue, String)
                    End Select

                    conn = Provider.CreateConnection(connect)
                    conn.Open()
                    ' Only the key value is parameterised. Table and column names are
                    ' concatenated. The text has no "?", so nothing is rewritten when parameters
                    ' are added.
                    command = Provider.CreateCommand("SELECT * FROM " & _sTableName & " where " & _sPrimaryColumnName & "=@PRIMARYKEY", conn)
                    command.Parameters.Add(Provider.CreateParameter("@PRIMARYKEY", DbType.String, PrimaryKeyString))
                    adapter = Provider.CreateDataAdapter(command)
                    ' AddWithKey gives the DataSet the key information the command builder needs
                    ' to generate the UPDATE's WHERE clause.
                    adapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
                    Provider.CreateCommandBuilder(adapter)
                    adapter.Fill(ds)

                    'Update a record
                    NewRow = ds.Tables(0).Rows(0)
                    For Each ss In _oParams.Keys
                        ' Each supplied value overwrites its column. Column lookup ignores case,
                        ' and an unknown key throws ArgumentException before anything is written.
                        NewRow(ss) = _oParams.Item(ss)
                    Next
                    ' Update sends only the modified row, through the command the builder
                    ' generated.
                    adapter.Update(ds)
                Catch e As Exception
                    ' Unlike the other catch blocks, this one keeps the caught exception itself as
                    ' the InnerException.
                    Throw New Exception(e.Message, e)
                Finally
                    NewRow = Nothing
                    ds = Nothing
                    adapter = Nothing
                    If conn IsNot Nothing Then conn.Close()
                    conn = Nothing
                    Provider = Nothing
                End Try
            End If
        End Sub


        ''' <summary>
        ''' Execute the update command
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub UpdateToDBByOleDb()
            Dim DataSchemaTable As DataTable
            Dim sStatement As String = String.Empty
            Dim i As Integer
            Dim Provider = New CPProviderFactory(System.Configuration.ConfigurationManager.AppSettings("Provider"))
            Dim connect As String = System.Configuration.ConfigurationManager.AppSettings("SQLSettings")
            Dim conn As IDbConnection = Nothing
            Dim command As OleDb.OleDbCommand
            Dim ss As String = String.Empty

            Dim sPrimaryKey As String = String.Empty

            DataSchemaTable = CPProviderFactory.GetTableSchema(_sTableName)
            ' The UPDATE sets only the columns present in _oParams, in schema order, followed by
            ' "WHERE key=?". The binding loop below must follow that same order.
            sStatement = GetUpdateSql(_sTableName, DataSchemaTable)

            Select Case _iPrimaryKeyType
                Case PrimaryKeyTypeCode.Guid
                    ' The key is formatted exactly as in the SqlClient update: braced upper-case
                    ' text for Guids, or the value cast to String for Varchar keys.
                    sPrimaryKey = Provider.GetCPGuid(_oPrimaryKeyValue)
                Case PrimaryKeyTypeCode.Varchar
                    sPrimaryKey = CType(_oPrimaryKeyValue, String)
            End Select
     
            Try
                conn = Provider.CreateConnection(connect)
                conn.Open()
                command = Provider.CreateCommand(sStatement, conn)

                ' Columns absent from _oParams get no parameter here, unlike the insert. This
                ' matches GetUpdateSql, which leaves them out of the SET list, so placeholders and
                ' parameters stay aligned.
                For i = 0 To DataSchemaTable.Rows.Count - 1
                    ss = DataSchemaTable.Rows(i).Item("ColumnName").ToString.ToUpper()
                    If _oParams.ContainsKey(ss) Then
                        If CType(DataSchemaTable.Rows(i).Item("ProviderType"), Integer) = 131 Then
                            'Boolean
                            If _oParams.Item(ss) Then
                                command.Parameters.Add("@" + ss, CType(DataSchemaTable.Rows(i).Item("ProviderType"), OleDb.OleDbType), CType(DataSchemaTable.Rows(i).Item("ColumnSize"), Integer)).Value = 1
                            Else
                                command.Parameters.Add("@" + ss, CType(DataSchemaTable.Rows(i).Item("ProviderType"), OleDb.OleDbType), CType(DataSchemaTable.Rows(i).Item("ColumnSize"), Integer)).Value = 0
                            End If
                        ElseIf CType(DataSchemaTable.Rows(i).Item("ProviderType"), Integer) = 130 Then
                            'Guid
                            If _oParams.Item(ss).GetType().ToString() = "System.DBNull" Then
                                command.Parameters.Add("@" + ss, CType(DataSchemaTable.Rows(i).Item("ProviderType"), OleDb.OleDbType), CType(DataSchemaTable.Rows(i).Item("ColumnSize"), Integer)).Value = _oParams.Item(ss)
                            Else
                                command.Parameters.Add("@" + ss, CType(DataSchemaTable.Rows(i).Item("ProviderType"), OleDb.OleDbType), CType(DataSchemaTable.Rows(i).Item("ColumnSize"), Integer)).Value = Provider.GetCPGuid(_oParams.Item(ss))
                            End If
                        Else
                            command.Parameters.Add("@" + ss, CType(DataSchemaTable.Rows(i).Item("ProviderType"), OleDb.OleDbType), CType(DataSchemaTable.Rows(i).Item("ColumnSize"), Integer)).Value = _oParams.Item(ss)
                        End If
                    End If
                Next

                ' The key parameter is added last because its "?" is the last placeholder in the
                ' statement. A Nothing key is sent as "".
                command.Parameters.AddWithValue("@PRIMARYKEY", If(sPrimaryKey, String.Empty))

                command.ExecuteNonQuery()

            Catch e As Exception
                Throw New Exception(e.Message, e.InnerException)
            Finally
                If command IsNot Nothing Then command.Dispose()
                If conn IsNot Nothing Then conn.Close()
                command = Nothing
                conn = Nothing
                Provider = Nothing
            End Try
        End Sub


        ''' <summary>
        '''  Insert Into TableName values (value1,value2...valueN)
        ''' </summary>
        ''' <param name="TableName"> 
        ''' TableName - this is the Table Name
        ''' </param>
        ''' <param name="oDataTable">
        ''' oDataTable - DataTable - this keeps all the columns need to be inserted 
        ''' and their Data properties
        ''' </param>
        ''' <returns>sql string</returns>
        Private Function GetInsertSql(ByVal TableName As String, ByRef oDataTable As DataTable) As String
            ' Builds one placeholder per schema column, in schema order. For columns ID and Name
            ' this gives "INSERT INTO T(ID,Name) VALUES (?,?)". Column names keep their schema
            ' casing, and a schema with no rows makes the Substring calls below throw
            ' ArgumentOutOfRangeException.
            Dim LoopCounter As Integer
            Dim sFields As String = String.Empty
            Dim sValueList As String = String.Empty

            sFields = ""
            sValueList = ""

            For LoopCounter = 0 To oDataTable.Rows.Count - 1
                sFields += oDataTable.Rows(LoopCounter).Item("ColumnName").ToString() + ","
                sValueList = sValueList + "?,"
            Next

            ' Each list ends with one comma, so removing one character from each leaves a valid
            ' comma-separated list.
            sFields = sFields.Substring(0, sFields.Length - 1)
            sValueList = sValueList.Substring(0, sValueList.Length - 1)
            sFields = "INSERT INTO " + TableName + "(" + sFields + ") VALUES (" + sValueList + ")"

            Return sFields
        End Function


        ''' <summary>
        ''' function to get update sql
        ''' </summary>
        ''' <param name="TableName">table name</param>
        ''' <param name="oDataTable">datatable</param>
        ''' <returns>string</returns>
        ''' <remarks></remarks>
        Private Function GetUpdateSql(ByVal TableName As String, ByRef oDataTable As DataTable) As String
            Dim Provider = New CPProviderFactory(System.Configuration.ConfigurationManager.AppSettings("Provider"))
            Dim oStringBuilder As New StringBuilder()
            Dim LoopCounter As Integer

            Dim ColumnName As String = String.Empty
            Dim sUpdateSql As String = String.Empty

            oStringBuilder.Append("UPDATE ")
            oStringBuilder.Append(TableName)
            oStringBuilder.Append(" SET ")

            For LoopCounter = 0 To oDataTable.Rows.Count - 1
                ' Schema names are upper-cased to match the _oParams keys and are written into the
                ' statement in upper case.
                ColumnName = oDataTable.Rows(LoopCounter).Item("ColumnName").ToString.ToUpper()
                If _oParams.ContainsKey(ColumnName) Then
                    oStringBuilder.Append(ColumnName)
                    oStringBuilder.Append("=?,")
                End If
            Next

            ' remove the last ' , '(comma) 
            sUpdateSql = oStringBuilder.ToString()
            ' The last character removed is the comma after the final "=?". For example, with a
            ' value for NAME only and primary column ID, this gives "UPDATE T SET NAME=? WHERE
            ' ID=?".
            ColumnName = sUpdateSql.Substring(0, sUpdateSql.Length - 1) + " WHERE " + _sPrimaryColumnName + "=?"

            Provider = Nothing
            Return ColumnName
        End Function

    End Class
#End Region
End Class
End Namespace
