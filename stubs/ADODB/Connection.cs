// Stand-in for the ADODB COM library (ActiveX Data Objects 2.x), which is COM and which no package
// serves. A small working replacement over ADO.NET's System.Data.SqlClient, holding only the members
// that the suite's VB parts call (016 LegacyInterface, 018, 019 AldaNo, 021): Connection, Command
// with Parameters and Properties ("Output Stream"), Recordset with Fields (client-side, fully
// fetched and disconnected), Stream for FOR XML output, and the enumerations.
// OLE DB connection strings are taken as they come: the "Provider=...;" part and other OLE DB-only
// keywords are dropped, the rest is handed to SqlClient. '?' markers in command text are bound by
// position, and a stored procedure's parameters are passed by position, as the OLE DB provider does.
using System;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Runtime.InteropServices;

namespace ADODB
{
    public class Connection
    {
        SqlConnection sql;
        SqlTransaction transaction;

        public string ConnectionString { get; set; } = "";
        public int CommandTimeout { get; set; } = 30;
        public int ConnectionTimeout { get; set; } = 15;
        public CursorLocationEnum CursorLocation { get; set; } = CursorLocationEnum.adUseServer;

        public int State => sql != null && sql.State == System.Data.ConnectionState.Open
            ? (int)ObjectStateEnum.adStateOpen : (int)ObjectStateEnum.adStateClosed;

        public void Open(string ConnectionString = "", string UserID = "", string Password = "", int Options = -1)
        {
            if (State == (int)ObjectStateEnum.adStateOpen)
                throw AdoError.Make(3705, "Operation is not allowed when the object is open.");
            if (!string.IsNullOrEmpty(ConnectionString))
                this.ConnectionString = ConnectionString;
            // With no connection string ADO falls back on the ODBC driver manager, which has no default source.
            if (string.IsNullOrWhiteSpace(this.ConnectionString))
                throw AdoError.Make(-2147467259, "Data source name not found and no default driver specified");
            var builder = ToSqlClient(this.ConnectionString);
            if (!string.IsNullOrEmpty(UserID)) builder.UserID = UserID;
            if (!string.IsNullOrEmpty(Password)) builder.Password = Password;
            if (!ContainsKey(this.ConnectionString, "connect timeout") && !ContainsKey(this.ConnectionString, "timeout"))
                builder.ConnectTimeout = ConnectionTimeout;
            var connection = new SqlConnection(builder.ConnectionString);
            connection.Open();
            sql = connection;
        }

        public void Close()
        {
            if (sql == null)
                throw AdoError.Make(3704, "Operation is not allowed when the object is closed.");
            transaction?.Dispose();
            transaction = null;
            sql.Dispose();
            sql = null;
        }

        public int BeginTrans()
        {
            if (transaction != null)
                throw AdoError.Make(-2147168237, "Only one transaction can be active on this session.");
            transaction = Require().BeginTransaction();
            return 1;
        }

        public void CommitTrans()
        {
            if (transaction == null)
                throw AdoError.Make(-2147168242, "No transaction is active.");
            transaction.Commit();
            transaction = null;
        }

        public void RollbackTrans()
        {
            if (transaction == null)
                throw AdoError.Make(-2147168242, "No transaction is active.");
            transaction.Rollback();
            transaction = null;
        }

        internal SqlCommand CreateSqlCommand()
        {
            var command = Require().CreateCommand();
            command.Transaction = transaction;
            return command;
        }

        SqlConnection Require()
        {
            if (sql == null || sql.State != System.Data.ConnectionState.Open)
                throw AdoError.Make(3709, "The connection cannot be used to perform this operation. It is either closed or invalid in this context.");
            return sql;
        }

        static bool ContainsKey(string connectionString, string key)
        {
            var parsed = new DbConnectionStringBuilder { ConnectionString = connectionString ?? "" };
            return parsed.ContainsKey(key);
        }

        // An OLE DB connection string in SqlClient's terms: "Provider" and the keywords SqlClient does
        // not know are dropped, a few OLE DB names are renamed.
        internal static SqlConnectionStringBuilder ToSqlClient(string oleDb)
        {
            var source = new DbConnectionStringBuilder { ConnectionString = oleDb ?? "" };
            var target = new SqlConnectionStringBuilder();
            foreach (string name in source.Keys)
            {
                var key = name.Trim();
                var value = Convert.ToString(source[name]);
                switch (key.ToLowerInvariant())
                {
                    case "provider":
                        continue;
                    case "use encryption for data":
                        key = "Encrypt";
                        break;
                    case "mars connection":
                        key = "MultipleActiveResultSets";
                        break;
                    case "location":
                        key = "Data Source";
                        break;
                }
                try
                {
                    target[key] = value;
                }
                catch (ArgumentException)
                {
                    // An OLE DB-only keyword (Auto Translate, OLE DB Services, ...): SqlClient has no use for it.
                }
                catch (FormatException)
                {
                }
            }
            return target;
        }
    }

    public class ConnectionClass : Connection
    {
    }

    // ADO reports its errors as COM errors with an HRESULT; VB's Err.Number reads the same number.
    static class AdoError
    {
        internal static Exception Make(int number, string message)
        {
            var hresult = number > 0 && number < 0xFFFF ? unchecked((int)0x800A0000) | number : number;
            return new COMException(message, hresult);
        }
    }
}
