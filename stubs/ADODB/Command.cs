// Stand-in for the ADODB COM library: Command, Parameters / Parameter and Properties / Property.
// Execute runs the command over SqlClient and returns a fully fetched, client-side Recordset (closed
// when the command returns no rows); with adExecuteStream the output (FOR XML text) goes into the
// Stream set as the "Output Stream" property.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Runtime.InteropServices;
using System.Text;

namespace ADODB
{
    /// <summary>
    /// Holds fewer members than ADO's Command: there is no Prepared, Name, State or Cancel here.
    /// </summary>
    public class Command
    {
        Connection connection;
        bool ownsConnection;

        public Command()
        {
            Parameters = new Parameters();
            // ADO fills a Command's Properties with the provider's dynamic properties. This stub
            // holds only "Output Stream", so asking for any other name throws error 3265.
            Properties = new Properties(new Property("Output Stream", null));
        }

        // A Connection, or a connection string from which the command opens its own connection
        // (closed again when ActiveConnection is set to another value or Nothing).
        public object ActiveConnection
        {
            get => connection;
            set => let_ActiveConnection(value);
        }

        public void let_ActiveConnection(object value)
        {
            if (ownsConnection && connection != null && connection.State == (int)ObjectStateEnum.adStateOpen)
                connection.Close();
            ownsConnection = false;
            connection = null;
            if (value is Connection given)
            {
                connection = given;
            }
            else if (value is string text)
            {
                var opened = new Connection();
                opened.Open(text);
                connection = opened;
                ownsConnection = true;
            }
            else if (value != null && !(value is DBNull))
            {
                throw AdoError.Make(3001, "Arguments are of the wrong type, are out of acceptable range, or are in conflict with one another.");
            }
        }

        public string CommandText { get; set; } = "";
        public CommandTypeEnum CommandType { get; set; } = CommandTypeEnum.adCmdUnknown;
        public int CommandTimeout { get; set; } = 30;
        public Parameters Parameters { get; }
        public Properties Properties { get; }

        public Parameter CreateParameter(string Name = "", DataTypeEnum Type = DataTypeEnum.adEmpty,
            ParameterDirectionEnum Direction = ParameterDirectionEnum.adParamInput, int Size = 0, object Value = null)
        {
            return new Parameter
            {
                Name = Name ?? "",
                Type = Type,
                Direction = Direction,
                Size = Size,
                Value = Value is System.Reflection.Missing ? null : Value
            };
        }

        /// <summary>
        /// Unlike ADO, whose Execute gives a forward-only server-side cursor by default, this stub
        /// returns a new Recordset that Recordset.Fill fills. With adExecuteStream it returns null
        /// instead and writes the output to the stream.
        /// </summary>
        public Recordset Execute([Optional] ref object RecordsAffected, [Optional] ref object Parameters, int Options = -1)
        {
            if (Parameters != null && !(Parameters is System.Reflection.Missing) && Parameters is object[] values)
                for (var i = 0; i < values.Length && i < this.Parameters.Count; i++)
                    this.Parameters[i].Value = values[i];

            var options = Options == (int)CommandTypeEnum.adCmdUnspecified ? 0 : Options;
            if ((options & (int)ExecuteOptionEnum.adExecuteStream) != 0)
            {
                if (!(Properties["Output Stream"].Value is Stream output))
                    throw AdoError.Make(3001, "The Output Stream property is not set to an open Stream.");
                RecordsAffected = RunToStream(output, options & 0x0F);
                return null;
            }
            var recordset = new Recordset();
            RecordsAffected = recordset.Fill(this, options & 0x0F);
            return (options & (int)ExecuteOptionEnum.adExecuteNoRecords) != 0 ? null : recordset;
        }

        // The SqlCommand for this command: '?' markers become @P1, @P2, ... in order, and a stored
        // procedure is called with its parameters by position.
        internal SqlCommand Build(int commandType)
        {
            if (connection == null)
                throw AdoError.Make(3709, "The connection cannot be used to perform this operation. It is either closed or invalid in this context.");
            var type = commandType == 0 || commandType == (int)CommandTypeEnum.adCmdUnspecified ? (int)CommandType : commandType;
            var command = connection.CreateSqlCommand();
            command.CommandTimeout = CommandTimeout;
            command.CommandType = System.Data.CommandType.Text;

            var names = new List<string>();
            for (var i = 0; i < Parameters.Count; i++)
            {
                var parameter = Parameters[i];
                var name = "@P" + (i + 1);
                names.Add(name);
                command.Parameters.Add(parameter.ToSql(name));
            }

            if (type == (int)CommandTypeEnum.adCmdStoredProc)
            {
                var text = new StringBuilder("EXEC ");
                var arguments = new List<string>();
                for (var i = 0; i < Parameters.Count; i++)
                {
                    var direction = Parameters[i].Direction;
                    if (direction == ParameterDirectionEnum.adParamReturnValue)
                        text.Append(names[i]).Append(" = ");
                    else if (direction == ParameterDirectionEnum.adParamOutput || direction == ParameterDirectionEnum.adParamInputOutput)
                        arguments.Add(names[i] + " OUTPUT");
                    else
                        arguments.Add(names[i]);
                }
                text.Append(CommandText).Append(' ').Append(string.Join(", ", arguments));
                command.CommandText = text.ToString();
            }
            else if (type == (int)CommandTypeEnum.adCmdTable)
            {
                command.CommandText = "SELECT * FROM " + CommandText;
            }
            else
            {
                command.CommandText = BindMarkers(CommandText, names);
            }
            return command;
        }

        // Replaces each '?' outside quotes, brackets and comments with the next parameter's name.
        static string BindMarkers(string sql, List<string> names)
        {
            var result = new StringBuilder(sql.Length + names.Count * 3);
            var next = 0;
            for (var i = 0; i < sql.Length; i++)
            {
                var c = sql[i];
                if (c == '\'' || c == '"' || c == '[')
                {
                    var close = c == '[' ? ']' : c;
                    var end = sql.IndexOf(close, i + 1);
                    while (end >= 0 && close != ']' && end + 1 < sql.Length && sql[end + 1] == close)
                        end = sql.IndexOf(close, end + 2);
                    end = end < 0 ? sql.Length - 1 : end;
                    result.Append(sql, i, end - i + 1);
                    i = end;
                }
                else if (c == '-' && i + 1 < sql.Length && sql[i + 1] == '-')
                {
                    var end = sql.IndexOf('\n', i);
                    end = end < 0 ? sql.Length - 1 : end;
                    result.Append(sql, i, end - i + 1);
                    i = end;
                }
                else if (c == '/' && i + 1 < sql.Length && sql[i + 1] == '*')
                {
                    var end = sql.IndexOf("*/", i + 2, StringComparison.Ordinal);
                    end = end < 0 ? sql.Length - 1 : end + 1;
                    result.Append(sql, i, end - i + 1);
                    i = end;
                }
                else if (c == '?' && next < names.Count)
                {
                    result.Append(names[next++]);
                }
                else
                {
                    result.Append(c);
                }
            }
            return result.ToString();
        }

        internal void CopyOutputs(SqlCommand command)
        {
            for (var i = 0; i < Parameters.Count; i++)
                if (Parameters[i].Direction != ParameterDirectionEnum.adParamInput)
                    Parameters[i].Value = AdoTypes.FromSql(command.Parameters[i].Value);
        }

        int RunToStream(Stream output, int commandType)
        {
            var text = new StringBuilder();
            int affected;
            using (var command = Build(commandType))
            {
                using (var reader = command.ExecuteReader())
                {
                    do
                    {
                        while (reader.Read())
                            if (reader.FieldCount > 0 && !reader.IsDBNull(0))
                                text.Append(Convert.ToString(reader.GetValue(0)));
                    } while (reader.NextResult());
                    affected = reader.RecordsAffected;
                }
                CopyOutputs(command);
            }
            output.Write(text.ToString());
            return affected;
        }
    }

    public class CommandClass : Command
    {
    }

    /// <summary>
    /// ADO's Parameter also has Attributes and AppendChunk, which this stub lacks, so a value can
    /// only be set whole through Value.
    /// </summary>
    public class Parameter
    {
        public string Name { get; set; } = "";
        public DataTypeEnum Type { get; set; }
        public ParameterDirectionEnum Direction { get; set; } = ParameterDirectionEnum.adParamInput;
        public int Size { get; set; }
        public object Value { get; set; }
        public byte Precision { get; set; }
        public byte NumericScale { get; set; }

        internal SqlParameter ToSql(string name)
        {
            var parameter = new SqlParameter(name, AdoTypes.ToSqlDbType(Type));
            switch (Direction)
            {
                case ParameterDirectionEnum.adParamOutput: parameter.Direction = ParameterDirection.Output; break;
                case ParameterDirectionEnum.adParamInputOutput: parameter.Direction = ParameterDirection.InputOutput; break;
                case ParameterDirectionEnum.adParamReturnValue: parameter.Direction = ParameterDirection.ReturnValue; break;
                default: parameter.Direction = ParameterDirection.Input; break;
            }
            if (parameter.SqlDbType == SqlDbType.Decimal && Precision > 0)
            {
                parameter.Precision = Precision;
                parameter.Scale = NumericScale;
            }
            // An input value goes whole (the server checks it against its column); an output of
            // variable length gets its declared size, or the largest one.
            if (parameter.Direction != ParameterDirection.Input && AdoTypes.IsVariableLength(Type))
                parameter.Size = Size > 0 ? Size : -1;
            if (parameter.Direction != ParameterDirection.Output && parameter.Direction != ParameterDirection.ReturnValue)
                parameter.Value = AdoTypes.ToSql(Type, Value);
            return parameter;
        }
    }

    /// <summary>
    /// ADO's Parameters collection also has Refresh, which asks the provider for a stored
    /// procedure's parameters. This stub has no Refresh, so every parameter has to be made with
    /// CreateParameter and added with Append, in the order the procedure takes them.
    /// </summary>
    public class Parameters : IEnumerable
    {
        readonly List<Parameter> items = new List<Parameter>();

        public int Count => items.Count;

        public Parameter this[object Index] => items[IndexOf(Index)];

        public void Append(object Object)
        {
            if (!(Object is Parameter parameter))
                throw AdoError.Make(3001, "Arguments are of the wrong type, are out of acceptable range, or are in conflict with one another.");
            items.Add(parameter);
        }

        public void Delete(object Index) => items.RemoveAt(IndexOf(Index));

        public IEnumerator GetEnumerator() => items.GetEnumerator();

        int IndexOf(object index)
        {
            if (index is string name)
            {
                var found = items.FindIndex(p => string.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase));
                if (found >= 0) return found;
            }
            else if (index != null && !(index is DBNull))
            {
                var position = Convert.ToInt32(index);
                if (position >= 0 && position < items.Count) return position;
            }
            throw AdoError.Make(3265, "Item cannot be found in the collection corresponding to the requested name or ordinal.");
        }
    }

    public class Property
    {
        internal Property(string name, object value)
        {
            Name = name;
            Value = value;
        }

        public string Name { get; }
        public object Value { get; set; }
    }

    public class Properties : IEnumerable
    {
        readonly List<Property> items;

        internal Properties(params Property[] properties) => items = new List<Property>(properties);

        public int Count => items.Count;

        public Property this[object Index]
        {
            get
            {
                var found = Index is string name
                    ? items.Find(p => string.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase))
                    : Index != null && Convert.ToInt32(Index) >= 0 && Convert.ToInt32(Index) < items.Count ? items[Convert.ToInt32(Index)] : null;
                if (found == null)
                    throw AdoError.Make(3265, "Item cannot be found in the collection corresponding to the requested name or ordinal.");
                return found;
            }
        }

        public IEnumerator GetEnumerator() => items.GetEnumerator();
    }
}
