// Stand-in for the ADODB COM library: Recordset, Fields and Field. A recordset is client-side: the
// rows of the command's first result are fetched at once and the recordset is then disconnected,
// as the callers' adUseClient / adOpenStatic recordsets are. A recordset may also be built in
// memory (Fields.Append, Open, AddNew, Update). A recordset opened from a command with a lock type
// other than read-only writes Update back to the row's base table, by its key columns. A
// uniqueidentifier reads as "{...}" text, as in ADO.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Globalization;
using System.Linq;
using System.Runtime.InteropServices;

namespace ADODB
{
    public class Recordset
    {
        internal readonly List<InternalField> columns = new List<InternalField>();
        List<object[]> rows = new List<object[]>();
        int position;
        object[] pending;
        bool open;
        string sort = "";
        // For an updatable recordset: each column's base table, column and key flag, the connection
        // the changes go back through, and the values rows held before they were changed.
        List<(string Table, string Column, bool Key)> baseColumns;
        Connection updateConnection;
        readonly Dictionary<object[], object[]> originals = new Dictionary<object[], object[]>();

        public Recordset()
        {
            Fields = new Fields(this);
        }

        public Fields Fields { get; }
        public object ActiveConnection { get; set; }
        public object ActiveCommand { get; private set; }
        public CursorLocationEnum CursorLocation { get; set; } = CursorLocationEnum.adUseServer;
        public CursorTypeEnum CursorType { get; set; } = CursorTypeEnum.adOpenForwardOnly;
        public LockTypeEnum LockType { get; set; } = LockTypeEnum.adLockReadOnly;

        public int State => open ? (int)ObjectStateEnum.adStateOpen : (int)ObjectStateEnum.adStateClosed;

        public bool EOF
        {
            get { RequireOpen(); return pending == null && position >= rows.Count; }
        }

        public bool BOF
        {
            get { RequireOpen(); return pending == null && (position < 0 || rows.Count == 0); }
        }

        /// <summary>
        /// This is always the number of rows held, because every recordset here is fully fetched;
        /// ADO gives -1 for a forward-only server-side cursor, which is the default CursorType and
        /// CursorLocation.
        /// </summary>
        public int RecordCount
        {
            get { RequireOpen(); return rows.Count; }
        }

        // "Name [ASC|DESC], ..." orders the rows and moves to the first one.
        public string Sort
        {
            get => sort;
            // Sorting works here whatever the CursorLocation is, while ADO needs a client-side
            // cursor for Sort.
            set
            {
                RequireOpen();
                sort = value ?? "";
                IOrderedEnumerable<object[]> ordered = null;
                foreach (var part in sort.Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries))
                {
                    var words = part.Trim().Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
                    var ordinal = Fields.OrdinalOf(words[0].Trim('[', ']'));
                    var descending = words.Length > 1 && words[1].Equals("DESC", StringComparison.OrdinalIgnoreCase);
                    Func<object[], object> key = row => row[ordinal];
                    ordered = ordered == null
                        ? (descending ? rows.OrderByDescending(key, ValueComparer.Instance) : rows.OrderBy(key, ValueComparer.Instance))
                        : (descending ? ordered.ThenByDescending(key, ValueComparer.Instance) : ordered.ThenBy(key, ValueComparer.Instance));
                }
                if (ordered != null) rows = ordered.ToList();
                position = 0;
            }
        }

        // Source: a Command, or SQL text run on ActiveConnection (a Connection or a connection
        // string); none opens the fields appended so far as an empty recordset.
        public void Open([Optional] object Source, [Optional] object ActiveConnection,
            CursorTypeEnum CursorType = CursorTypeEnum.adOpenUnspecified, LockTypeEnum LockType = LockTypeEnum.adLockUnspecified, int Options = -1)
        {
            if (open)
                throw AdoError.Make(3705, "Operation is not allowed when the object is open.");
            if (CursorType != CursorTypeEnum.adOpenUnspecified) this.CursorType = CursorType;
            if (LockType != LockTypeEnum.adLockUnspecified) this.LockType = LockType;
            if (Source is Command command)
            {
                Fill(command, Options == (int)CommandTypeEnum.adCmdUnspecified ? 0 : Options & 0x0F);
            }
            else if (Source is string sql && !string.IsNullOrEmpty(sql))
            {
                var connection = ActiveConnection is System.Reflection.Missing ? this.ActiveConnection : ActiveConnection;
                var textCommand = new Command { ActiveConnection = connection, CommandText = sql, CommandType = CommandTypeEnum.adCmdText };
                Fill(textCommand, Options == (int)CommandTypeEnum.adCmdUnspecified ? 0 : Options & 0x0F);
            }
            else
            {
                rows = new List<object[]>();
                position = 0;
                open = true;
            }
        }

        // Runs the command and takes its first result with columns; returns the rows affected.
        internal int Fill(Command command, int commandType)
        {
            int affected;
            var updatable = LockType != LockTypeEnum.adLockReadOnly && LockType != LockTypeEnum.adLockUnspecified;
            using (var sql = command.Build(commandType))
            {
                using (var reader = sql.ExecuteReader(updatable ? System.Data.CommandBehavior.KeyInfo : System.Data.CommandBehavior.Default))
                {
                    columns.Clear();
                    rows = new List<object[]>();
                    originals.Clear();
                    baseColumns = null;
                    if (reader.FieldCount > 0 && updatable)
                    {
                        baseColumns = new List<(string, string, bool)>();
                        foreach (System.Data.DataRow info in reader.GetSchemaTable().Rows)
                        {
                            var schema = Convert.ToString(info["BaseSchemaName"]);
                            var table = Convert.ToString(info["BaseTableName"]);
                            baseColumns.Add((string.IsNullOrEmpty(table) ? null : (string.IsNullOrEmpty(schema) ? "" : Quote(schema) + ".") + Quote(table),
                                Convert.ToString(info["BaseColumnName"]), info["IsKey"] is bool key && key));
                        }
                        updateConnection = command.ActiveConnection as Connection;
                    }
                    if (reader.FieldCount > 0)
                    {
                        for (var i = 0; i < reader.FieldCount; i++)
                            columns.Add(new InternalField(this, i, reader.GetName(i), AdoTypes.FromSqlTypeName(reader.GetDataTypeName(i))));
                        while (reader.Read())
                        {
                            var row = new object[reader.FieldCount];
                            for (var i = 0; i < row.Length; i++)
                                row[i] = AdoTypes.FromSql(reader.GetValue(i));
                            rows.Add(row);
                        }
                    }
                    open = reader.FieldCount > 0;
                    while (reader.NextResult()) { }
                    affected = reader.RecordsAffected;
                }
                command.CopyOutputs(sql);
            }
            position = 0;
            ActiveCommand = command;
            ActiveConnection = command.ActiveConnection;
            return affected;
        }

        public void Close()
        {
            RequireOpen();
            open = false;
            // Values pending from AddNew are dropped here without an error; ADO raises an error
            // when Close is called while an edit is neither updated nor cancelled.
            pending = null;
            rows = new List<object[]>();
        }

        public void MoveFirst() { RequireOpen(); Commit(); position = 0; }
        /// <summary>
        /// An empty recordset raises no error here: MoveFirst leaves the position at 0, and
        /// MoveLast leaves it at -1, so BOF is true but EOF is false. ADO raises error 3021 for
        /// either move.
        /// </summary>
        public void MoveLast() { RequireOpen(); Commit(); position = rows.Count - 1; }

        public void MoveNext()
        {
            RequireOpen();
            Commit();
            if (position >= rows.Count) throw NoCurrentRecord();
            position++;
        }

        public void MovePrevious()
        {
            RequireOpen();
            Commit();
            if (position < 0) throw NoCurrentRecord();
            // Backward moves work here on any CursorType, whereas ADO refuses them on a
            // forward-only cursor.
            position--;
        }

        public void AddNew([Optional] object FieldList, [Optional] object Values)
        {
            RequireOpen();
            Commit();
            // A new row stays in memory only. Commit appends it to the rows, and Update writes
            // back only changes to rows read from the database, so nothing is inserted into a
            // table, unlike ADO's AddNew on an updatable recordset.
            pending = new object[columns.Count];
            for (var i = 0; i < pending.Length; i++) pending[i] = DBNull.Value;
            if (!(FieldList is System.Reflection.Missing) && FieldList != null)
            {
                Assign(FieldList, Values);
                Commit();
            }
        }

        public void Update([Optional] object Fields, [Optional] object Values)
        {
            RequireOpen();
            if (!(Fields is System.Reflection.Missing) && Fields != null)
                Assign(Fields, Values);
            if (pending == null && position >= 0 && position < rows.Count && originals.TryGetValue(rows[position], out var original))
            {
                WriteBack(rows[position], original);
                originals.Remove(rows[position]);
            }
            Commit();
        }

        // UPDATE of the changed columns of the row's base table, found by the key columns' values as read.
        void WriteBack(object[] row, object[] original)
        {
            var changed = Enumerable.Range(0, columns.Count).Where(i => baseColumns[i].Table != null && !Equals(row[i], original[i])).ToList();
            if (changed.Count == 0) return;
            var keys = Enumerable.Range(0, columns.Count).Where(i => baseColumns[i].Key).ToList();
            if (keys.Count == 0 || updateConnection == null)
                throw AdoError.Make(-2147467259, "Insufficient key column information for updating or refreshing.");
            using (var command = updateConnection.CreateSqlCommand())
            {
                var set = changed.Select((c, n) => Quote(baseColumns[c].Column) + " = @S" + n);
                var where = keys.Select((k, n) => Quote(baseColumns[k].Column) + " = @K" + n);
                command.CommandText = "UPDATE " + baseColumns[keys[0]].Table + " SET " + string.Join(", ", set) + " WHERE " + string.Join(" AND ", where);
                for (var n = 0; n < changed.Count; n++)
                    command.Parameters.Add(new SqlParameter("@S" + n, AdoTypes.ToSqlDbType(columns[changed[n]].Type)) { Value = AdoTypes.ToSql(columns[changed[n]].Type, row[changed[n]]) });
                for (var n = 0; n < keys.Count; n++)
                    command.Parameters.Add(new SqlParameter("@K" + n, AdoTypes.ToSqlDbType(columns[keys[n]].Type)) { Value = AdoTypes.ToSql(columns[keys[n]].Type, original[keys[n]]) });
                if (command.ExecuteNonQuery() == 0)
                    throw AdoError.Make(-2147217864, "Row cannot be located for updating. Some values may have been changed since it was last read.");
            }
        }

        static string Quote(string name) => "[" + name.Replace("]", "]]") + "]";

        // The rows from the current one on, as an array (field, row); the recordset ends at EOF.
        public object GetRows(int Rows = -1, object Start = null, object Fields = null)
        {
            RequireOpen();
            if (EOF) throw NoCurrentRecord();
            var count = Rows < 0 ? rows.Count - position : Math.Min(Rows, rows.Count - position);
            var result = new object[columns.Count, count];
            for (var r = 0; r < count; r++)
                for (var c = 0; c < columns.Count; c++)
                    result[c, r] = rows[position + r][c];
            position += count;
            return result;
        }

        void Assign(object names, object values)
        {
            if (names is Array nameList && values is Array valueList)
            {
                var i = 0;
                foreach (var name in nameList)
                    this.Fields[name].Value = valueList.GetValue(valueList.GetLowerBound(0) + i++);
            }
            else
            {
                this.Fields[names].Value = values;
            }
        }

        /// <summary>
        /// Moving off a changed row read from the database does not write it back here; only Update
        /// does, while ADO updates an edited record implicitly when a move leaves it.
        /// </summary>
        void Commit()
        {
            if (pending == null) return;
            rows.Add(pending);
            pending = null;
            position = rows.Count - 1;
        }

        internal void AppendColumn(string name, DataTypeEnum type, int size)
        {
            if (open)
                throw AdoError.Make(3219, "Operation is not allowed in this context.");
            columns.Add(new InternalField(this, columns.Count, name, type) { DefinedSize = size });
        }

        // A change to a row read from an updatable recordset keeps the row's values as read, for Update.
        internal void SetValue(int ordinal, object value)
        {
            var row = CurrentRow();
            if (baseColumns != null && pending == null && !originals.ContainsKey(row))
                originals[row] = (object[])row.Clone();
            row[ordinal] = value;
        }

        internal object[] CurrentRow()
        {
            RequireOpen();
            if (pending != null) return pending;
            if (position < 0 || position >= rows.Count) throw NoCurrentRecord();
            return rows[position];
        }

        void RequireOpen()
        {
            if (!open)
                throw AdoError.Make(3704, "Operation is not allowed when the object is closed.");
        }

        static Exception NoCurrentRecord() =>
            AdoError.Make(3021, "Either BOF or EOF is True, or the current record has been deleted. Requested operation requires a current record.");

        sealed class ValueComparer : IComparer<object>
        {
            internal static readonly ValueComparer Instance = new ValueComparer();

            public int Compare(object x, object y)
            {
                var xNull = x == null || x is DBNull;
                var yNull = y == null || y is DBNull;
                if (xNull || yNull) return xNull == yNull ? 0 : xNull ? -1 : 1;
                if (x is string a && y is string b) return string.Compare(a, b, CultureInfo.CurrentCulture, CompareOptions.IgnoreCase);
                if (x is IComparable comparable && x.GetType() == y.GetType()) return comparable.CompareTo(y);
                return Convert.ToDouble(x, CultureInfo.InvariantCulture).CompareTo(Convert.ToDouble(y, CultureInfo.InvariantCulture));
            }
        }
    }

    public class RecordsetClass : Recordset
    {
    }

    public class Fields : IEnumerable
    {
        readonly Recordset recordset;

        internal Fields(Recordset recordset) => this.recordset = recordset;

        public int Count => recordset.columns.Count;

        public Field this[object Index] => recordset.columns[Index is string name ? OrdinalOf(name) : Ordinal(Index)];

        /// <summary>
        /// Attrib and FieldValue are ignored in this stub; only the name, type and size are kept.
        /// </summary>
        public void Append(string Name, DataTypeEnum Type, int DefinedSize = 0,
            FieldAttributeEnum Attrib = FieldAttributeEnum.adFldUnspecified, object FieldValue = null)
            => recordset.AppendColumn(Name, Type, DefinedSize);

        public IEnumerator GetEnumerator() => recordset.columns.GetEnumerator();

        internal int OrdinalOf(string name)
        {
            var found = recordset.columns.FindIndex(f => string.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase));
            if (found < 0) throw NotFound();
            return found;
        }

        int Ordinal(object index)
        {
            var ordinal = index == null || index is DBNull ? -1 : Convert.ToInt32(index, CultureInfo.InvariantCulture);
            if (ordinal < 0 || ordinal >= recordset.columns.Count) throw NotFound();
            return ordinal;
        }

        static Exception NotFound() =>
            AdoError.Make(3265, "Item cannot be found in the collection corresponding to the requested name or ordinal.");
    }

    // A field reads and writes the recordset's current row. Like a COM field seen through its
    // default member, it converts to its Value (IConvertible), e.g. in CStr(field) or field & "".
    public abstract class Field : IConvertible
    {
        readonly Recordset recordset;
        readonly int ordinal;
        object chunkRow;
        int chunkOffset;
        object appendRow;

        internal Field(Recordset recordset, int ordinal, string name, DataTypeEnum type)
        {
            this.recordset = recordset;
            this.ordinal = ordinal;
            Name = name;
            Type = type;
        }

        public string Name { get; }
        public DataTypeEnum Type { get; }
        /// <summary>
        /// Only Fields.Append sets this, so fields read from a command keep 0 here, while ADO gives
        /// them the column's defined size.
        /// </summary>
        public int DefinedSize { get; internal set; }

        public object Value
        {
            get => recordset.CurrentRow()[ordinal];
            set => recordset.SetValue(ordinal, value is Field other ? other.Value : value ?? DBNull.Value);
        }

        // Bytes held by the value: a binary's length, two a character for Unicode text.
        public int ActualSize
        {
            get
            {
                var value = Value;
                if (value is byte[] bytes) return bytes.Length;
                if (value is string text)
                    return Type == DataTypeEnum.adChar || Type == DataTypeEnum.adVarChar || Type == DataTypeEnum.adLongVarChar
                        ? text.Length : text.Length * 2;
                return value is DBNull ? 0 : DefinedSize;
            }
        }

        // The next Length bytes (binary) or characters (text) of the value; Null at its end.
        public object GetChunk(int Length)
        {
            var row = recordset.CurrentRow();
            if (!ReferenceEquals(row, chunkRow))
            {
                chunkRow = row;
                chunkOffset = 0;
            }
            var value = row[ordinal];
            if (value is byte[] bytes)
            {
                if (chunkOffset >= bytes.Length) return DBNull.Value;
                var part = new byte[Math.Min(Length, bytes.Length - chunkOffset)];
                Array.Copy(bytes, chunkOffset, part, 0, part.Length);
                chunkOffset += part.Length;
                return part;
            }
            if (value is string text)
            {
                if (chunkOffset >= text.Length) return DBNull.Value;
                var part = text.Substring(chunkOffset, Math.Min(Length, text.Length - chunkOffset));
                chunkOffset += part.Length;
                return part;
            }
            return DBNull.Value;
        }

        // The first chunk appended on a row replaces the value; the next ones add to it.
        public void AppendChunk(object Data)
        {
            var row = recordset.CurrentRow();
            var current = ReferenceEquals(row, appendRow) ? row[ordinal] : DBNull.Value;
            appendRow = row;
            if (Data is byte[] more)
            {
                var before = current as byte[] ?? new byte[0];
                var joined = new byte[before.Length + more.Length];
                before.CopyTo(joined, 0);
                more.CopyTo(joined, before.Length);
                recordset.SetValue(ordinal, joined);
            }
            else
            {
                recordset.SetValue(ordinal, (current is DBNull ? "" : Convert.ToString(current)) + Convert.ToString(Data));
            }
        }

        public override string ToString() => Convert.ToString(Value, CultureInfo.CurrentCulture);

        TypeCode IConvertible.GetTypeCode() => Convert.GetTypeCode(Value);
        bool IConvertible.ToBoolean(IFormatProvider provider) => Convert.ToBoolean(Value, provider);
        byte IConvertible.ToByte(IFormatProvider provider) => Convert.ToByte(Value, provider);
        char IConvertible.ToChar(IFormatProvider provider) => Convert.ToChar(Value, provider);
        DateTime IConvertible.ToDateTime(IFormatProvider provider) => Convert.ToDateTime(Value, provider);
        decimal IConvertible.ToDecimal(IFormatProvider provider) => Convert.ToDecimal(Value, provider);
        double IConvertible.ToDouble(IFormatProvider provider) => Convert.ToDouble(Value, provider);
        short IConvertible.ToInt16(IFormatProvider provider) => Convert.ToInt16(Value, provider);
        int IConvertible.ToInt32(IFormatProvider provider) => Convert.ToInt32(Value, provider);
        long IConvertible.ToInt64(IFormatProvider provider) => Convert.ToInt64(Value, provider);
        sbyte IConvertible.ToSByte(IFormatProvider provider) => Convert.ToSByte(Value, provider);
        float IConvertible.ToSingle(IFormatProvider provider) => Convert.ToSingle(Value, provider);
        string IConvertible.ToString(IFormatProvider provider) => Convert.ToString(Value, provider);
        object IConvertible.ToType(Type conversionType, IFormatProvider provider) => Convert.ChangeType(Value, conversionType, provider);
        ushort IConvertible.ToUInt16(IFormatProvider provider) => Convert.ToUInt16(Value, provider);
        uint IConvertible.ToUInt32(IFormatProvider provider) => Convert.ToUInt32(Value, provider);
        ulong IConvertible.ToUInt64(IFormatProvider provider) => Convert.ToUInt64(Value, provider);
    }

    // The field class behind Fields(x): its type name is the one 016's Resource.UpdateFeatureLicense checks.
    public sealed class InternalField : Field
    {
        internal InternalField(Recordset recordset, int ordinal, string name, DataTypeEnum type)
            : base(recordset, ordinal, name, type)
        {
        }
    }
}
