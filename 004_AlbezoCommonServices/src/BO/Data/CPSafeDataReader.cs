using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Data;

using Albezo.CommonServices.BO.DataTypes;

namespace Albezo.CommonServices.BO.Data
{
    /// <summary>
    /// A class to wrap an <see cref="IDataReader"/> and provide friendly <see cref="GetString(string)"/>, <see cref="GetInt32(string)"/>, etc. methods which return a <c>null</c> value to the caller when the underlying database is a <c>NULL</c> value.
    /// </summary>
    public class CPSafeDataReader : Csla.Data.SafeDataReader
    {
        /// <summary>
        /// Creates a new instance of this <see cref="SafeDataReader"/> class which wraps the provided <see cref="IDataReader"/>.
        /// </summary>
        /// <param name="dataReader"><see cref="IDataReader"/> which is being wrapped and is providing data.</param>
        public CPSafeDataReader(IDataReader dataReader) : base(dataReader)
        {
        }

        /// <summary>
        /// Creates a new instance of this <see cref="SafeDataReader"/> class which wraps the collection of <see cref="DataRow"/> objects.
        /// </summary>
        /// <param name="rows"><see cref="IEnumerable{DataRow}"/> which is being wrapped and is providing data.</param>
        public CPSafeDataReader(IEnumerable<DataRow> rows) : base(ToDataTable(rows).CreateDataReader())
        {
        }

        private static DataTable ToDataTable(IEnumerable<DataRow> rows)
        {
            var list = new List<DataRow>(rows);
            return list.Count == 0 ? new DataTable() : list.CopyToDataTable();
        }

        #region DataReader primitives

        /// <summary>
        /// Gets the value in the column as a <see cref="Guid"/> or <c>null</c> if the value is <c>NULL</c>.
        /// </summary>
        /// <param name="name">The name of the column to examine.</param>
        /// <returns>The value of the column specified or <c>null</c> if the value is <c>NULL</c> in the database.</returns>
        public Guid? GetNullableGuid(string name)
        {
            // Resolves the column by name on each call, so the name lookup runs for every row
            // read; callers in a loop can take the ordinal once and use the internal int overload
            // instead.
            return GetNullableGuid(DataReader.GetOrdinal(name));
        }

        /// <summary>
        /// The ordinal overloads are internal so that the identity builders below can share them
        /// without exposing index-based reads.
        /// </summary>
        internal Guid? GetNullableGuid(int i)
        {
            // The IsDBNull check has to come first: the raw GetGuid on the wrapped reader is
            // called directly, not the base class's null-safe version, so a NULL would otherwise
            // throw.
            return DataReader.IsDBNull(i) ? null : (Guid?)DataReader.GetGuid(i);
        }

        /// <summary>
        /// Gets the value in the column as an <see cref="Int32"/> or <c>null</c> if the value is <c>NULL</c>.
        /// </summary>
        /// <param name="name">The name of the column to examine.</param>
        /// <returns>The value of the column specified or <c>null</c> if the value is <c>NULL</c> in the database.</returns>
        public Int32? GetNullableInt32(string name)
        {
            return GetNullableInt32(DataReader.GetOrdinal(name));
        }

        internal Int32? GetNullableInt32(int i)
        {
            // Reads through DataReader rather than the inherited GetInt32, because the base class
            // turns NULL into zero and the nullable result would lose the difference between NULL
            // and 0.
            return DataReader.IsDBNull(i) ? null : (Int32?)DataReader.GetInt32(i);
        }

        /// <summary>
        /// Gets the value in the column as a <see cref="Double"/> or <c>null</c> if the value is <c>NULL</c>.
        /// </summary>
        /// <param name="name">The name of the column to examine.</param>
        /// <returns>The value of the column specified or <c>null</c> if the value is <c>NULL</c> in the database.</returns>
        public Double? GetNullableDouble(string name)
        {
            return GetNullableDouble(DataReader.GetOrdinal(name));
        }

        internal Double? GetNullableDouble(int i)
        {
            return DataReader.IsDBNull(i) ? null : (Double?)DataReader.GetDouble(i);
        }

        /// <summary>
        /// Gets the value in the column as a <see cref="Boolean"/> or <c>null</c> if the value is <c>NULL</c>.
        /// </summary>
        /// <param name="name">The name of the column to examine.</param>
        /// <returns>The value of the column specified or <c>null</c> if the value is <c>NULL</c> in the database.</returns>
        public Boolean? GetNullableBoolean(string name)
        {
            return GetNullableBoolean(DataReader.GetOrdinal(name));
        }

        internal Boolean? GetNullableBoolean(int i)
        {
            return DataReader.IsDBNull(i) ? null : (Boolean?)DataReader.GetBoolean(i);
        }

        /// <summary>
        /// Gets the value in the column as a <see cref="Byte"/> or <c>null</c> if the value is <c>NULL</c>.
        /// </summary>
        /// <param name="name">The name of the column to examine.</param>
        /// <returns>The value of the column specified or <c>null</c> if the value is <c>NULL</c> in the database.</returns>
        public Byte? GetNullableByte(string name)
        {
            return GetNullableByte(DataReader.GetOrdinal(name));
        }

        internal Byte? GetNullableByte(int i)
        {
            return DataReader.IsDBNull(i) ? null : (Byte?)DataReader.GetByte(i);
        }

        /// <summary>
        /// Gets the stream of bytes from the database.
        /// </summary>
        /// <param name="name">The name of the column to examine.</param>
        /// <param name="fieldOffset">The zero-based field offset where the data stream starts.</param>
        /// <param name="buffer">An array of type <see cref="Byte"/> into which the data stream should be placed. (This parameter can be <c>null</c> to retrieve the size of the field.)</param>
        /// <param name="bufferOffset">The offset into the <paramref name="buffer"/> where the data should be placed.</param>
        /// <param name="length">The number of bytes to retrieve.</param>
        /// <returns>Total number of bytes read or <c>null</c> if the value is <c>NULL</c> in the database.</returns>
        public Int64? GetNullableBytes(string name, long fieldOffset, byte[] buffer, int bufferOffset, int length)
        {
            return GetNullableBytes(DataReader.GetOrdinal(name), fieldOffset, buffer, bufferOffset, length);
        }

        internal Int64? GetNullableBytes(Int32 i, long fieldOffset, byte[] buffer, int bufferOffset, int length)
        {
            // A NULL column gives null rather than a byte count of zero, so callers can tell a
            // NULL field from an empty one.
            return DataReader.IsDBNull(i) ? null : (Int64?)DataReader.GetBytes(i, fieldOffset, buffer, bufferOffset, length);
        }

        /// <summary>
        /// Gets the value in the column as a <see cref="Char"/> or <c>null</c> if the value is <c>NULL</c>.
        /// </summary>
        /// <param name="name">The name of the column to examine.</param>
        /// <returns>The value of the column specified or <c>null</c> if the value is <c>NULL</c> in the database.</returns>
        public Char? GetNullableChar(string name)
        {
            return GetNullableChar(DataReader.GetOrdinal(name));
        }

        internal Char? GetNullableChar(int i)
        {
            // NULL is checked before the buffer is made, so nothing is read from a NULL column.
            if (DataReader.IsDBNull(i))
                return null;

            // The one-element buffer takes only the first character; in a longer text column the
            // rest is ignored. For example, "AB" gives 'A'.
            var c = new Char[1];
            // The count that comes back is not checked, so an empty non-NULL value leaves c[0] at
            // '\0' and returns that rather than null.
            DataReader.GetChars(i, 0, c, 0, 1);

            return c[0];
        }

        /// <summary>
        /// Gets the stream of characters from the database.
        /// </summary>
        /// <param name="name">The name of the column to examine.</param>
        /// <param name="fieldOffset">The zero-based field offset where the data stream starts.</param>
        /// <param name="buffer">An array of type <see cref="Char"/> into which the data stream should be placed. (This parameter can be <c>null</c> to retrieve the size of the field.)</param>
        /// <param name="bufferOffset">The offset into the <paramref name="buffer"/> where the data should be placed.</param>
        /// <param name="length">The number of character to retrieve.</param>
        /// <returns>Total number of characters read or <c>null</c> if the value is <c>NULL</c> in the database.</returns>
        public Int64? GetNullableChars(string name, long fieldOffset, char[] buffer, int bufferOffset, int length)
        {
            return GetNullableChars(DataReader.GetOrdinal(name), fieldOffset, buffer, bufferOffset, length);
        }

        internal Int64? GetNullableChars(Int32 i, long fieldOffset, char[] buffer, int bufferOffset, int length)
        {
            return DataReader.IsDBNull(i) ? null : (Int64?)DataReader.GetChars(i, fieldOffset, buffer, bufferOffset, length);
        }

        /// <summary>
        /// Gets the value in the column as a <see cref="Decimal"/> or <c>null</c> if the value is <c>NULL</c>.
        /// </summary>
        /// <param name="name">The name of the column to examine.</param>
        /// <returns>The value of the column specified or <c>null</c> if the value is <c>NULL</c> in the database.</returns>
        public Decimal? GetNullableDecimal(string name)
        {
            return GetNullableDecimal(DataReader.GetOrdinal(name));
        }

        internal Decimal? GetNullableDecimal(int i)
        {
            return DataReader.IsDBNull(i) ? null : (Decimal?)DataReader.GetDecimal(i);
        }

        /// <summary>
        /// Gets the value in the column as a <see cref="Single"/> or <c>null</c> if the value is <c>NULL</c>.
        /// </summary>
        /// <param name="name">The name of the column to examine.</param>
        /// <returns>The value of the column specified or <c>null</c> if the value is <c>NULL</c> in the database.</returns>
        public float? GetNullableFloat(string name)
        {
            return GetNullableFloat(DataReader.GetOrdinal(name));
        }

        internal float? GetNullableFloat(int i)
        {
            return DataReader.IsDBNull(i) ? null : (float?)DataReader.GetFloat(i);
        }

        /// <summary>
        /// Gets the value in the column as a <see cref="Int16"/> or <c>null</c> if the value is <c>NULL</c>.
        /// </summary>
        /// <param name="name">The name of the column to examine.</param>
        /// <returns>The value of the column specified or <c>null</c> if the value is <c>NULL</c> in the database.</returns>
        public Int16? GetNullableInt16(string name)
        {
            return GetNullableInt16(DataReader.GetOrdinal(name));
        }

        internal Int16? GetNullableInt16(int i)
        {
            return DataReader.IsDBNull(i) ? null : (Int16?)DataReader.GetInt16(i);
        }

        /// <summary>
        /// Gets the value in the column as an <see cref="Int64"/> or <c>null</c> if the value is <c>NULL</c>.
        /// </summary>
        /// <param name="name">The name of the column to examine.</param>
        /// <returns>The value of the column specified or <c>null</c> if the value is <c>NULL</c> in the database.</returns>
        public Int64? GetNullableInt64(string name)
        {
            return GetNullableInt64(DataReader.GetOrdinal(name));
        }

        internal Int64? GetNullableInt64(int i)
        {
            return DataReader.IsDBNull(i) ? null : (Int64?)DataReader.GetInt64(i);
        }

        #endregion


        /// <summary>
        /// Column names are compared ignoring case under the invariant culture, so "CodeId" matches
        /// "CODEID". Every field is scanned, and if there are no columns the result is false.
        /// </summary>
        public bool HasColumn(string columnName)
        {
            for (int i = 0; i < DataReader.FieldCount; i++)
            {
                // Matches on the first hit; duplicate column names still give true only once.
                if (DataReader.GetName(i).Equals(columnName, StringComparison.InvariantCultureIgnoreCase))
                    return true;
            }
            return false;
        }

        #region Identity fields

        #region Guids

        /// <summary>
        /// Retrieves an <see cref="IdentityField"/> <see cref="Guid"/>.
        /// </summary>
        /// <param name="id">The column specifying the identifier.</param>
        /// <returns>An <see cref="IdentityField"/> <see cref="Guid"/>.</returns>
        public IdentityField<Guid> GetIdentityField(string id)
        {
            // GetOrdinal throws when the column is missing; use HasColumn first for optional
            // columns.
            return GetIdentityField(DataReader.GetOrdinal(id));
        }

        internal IdentityField<Guid> GetIdentityField(int id)
        {
            // Guid keys may come back as text or as native Guid columns. Text is parsed with new
            // Guid, which throws on a value that is not a well-formed Guid; the base class reads
            // NULL text as an empty string, and that throws too.
            return DataReader.GetFieldType(id).Equals(typeof(string)) ? new IdentityField<Guid>(new Guid(GetString(id))) : new IdentityField<Guid>(GetGuid(id));
        }

        /// <summary>
        /// Retrieves an <see cref="IdentityField"/> <see cref="Guid"/> with a name field.
        /// </summary>
        /// <param name="id">The column specifying the identifier.</param>
        /// <param name="name">The column specifying the name text of the object.</param>
        /// <returns>An <see cref="IdentityField"/> <see cref="Guid"/>.</returns>
        public IdentityField<Guid> GetIdentityField(string id, string name)
        {
            return GetIdentityField(DataReader.GetOrdinal(id), DataReader.GetOrdinal(name));
        }

        internal virtual IdentityField<Guid> GetIdentityField(int id, int name)
        {
            // The name is read with the base GetString, which gives an empty string for NULL, so
            // Name is never null when built here.
            return DataReader.GetFieldType(id).Equals(typeof(string)) ? new IdentityField<Guid>(new Guid(GetString(id)), GetString(name)) : new IdentityField<Guid>(GetGuid(id), GetString(name));
        }

        /// <summary>
        /// Retrieves an <see cref="IdentityField"/> <see cref="Guid"/> with a name and alternate name field.
        /// </summary>
        /// <param name="id">The column specifying the identifier.</param>
        /// <param name="name">The column specifying the name text of the object.</param>
        /// <param name="alternateName">The column specifying the alternate name text of the object.</param>
        /// <returns>An <see cref="IdentityField"/> <see cref="Guid"/>.</returns>
        public IdentityField<Guid> GetIdentityField(string id, string name, string alternateName)
        {
            return GetIdentityField(DataReader.GetOrdinal(id), DataReader.GetOrdinal(name), DataReader.GetOrdinal(alternateName));
        }

        internal virtual IdentityField<Guid> GetIdentityField(int id, int name, int alternateName)
        {
            return DataReader.GetFieldType(id).Equals(typeof(string)) ? new IdentityField<Guid>(new Guid(GetString(id)), GetString(name), GetString(alternateName)) : new IdentityField<Guid>(GetGuid(id), GetString(name), GetString(alternateName));
        }

        /// <summary>
        /// Retrieves an <see cref="IdentityField"/> <see cref="Guid"/> with a name , alternate name and full name field.
        /// </summary>
        /// <param name="id">The column specifying the identifier.</param>
        /// <param name="name">The column specifying the name text of the object.</param>
        /// <param name="alternateName">The column specifying the alternate name text of the object.</param>
        /// <param name="fullName">The column specifying the full name of the object.</param>
        /// <returns>An <see cref="IdentityField"/> <see cref="Guid"/>.</returns>
        public IdentityField<Guid> GetIdentityField(string id, string name, string alternateName, string fullName)
        {
            return GetIdentityField(DataReader.GetOrdinal(id), DataReader.GetOrdinal(name), DataReader.GetOrdinal(alternateName), DataReader.GetOrdinal(fullName));
        }

        internal virtual IdentityField<Guid> GetIdentityField(int id, int name, int alternateName, int fullName)
        {
            return DataReader.GetFieldType(id).Equals(typeof(string)) ? new IdentityField<Guid>(new Guid(GetString(id)), GetString(name), GetString(alternateName), GetString(fullName)) : new IdentityField<Guid>(GetGuid(id), GetString(name), GetString(alternateName), GetString(fullName));
        }

        /// <summary>
        /// Retrieves a nullable <see cref="IdentityField"/> <see cref="Guid"/>.
        /// </summary>
        /// <param name="id">The column specifying the identifier.</param>
        /// <returns>An <see cref="IdentityField"/> <see cref="Guid"/>.</returns>
        public IdentityField<Guid?> GetNullableIdentityField(string id)
        {
            return GetNullableIdentityField(DataReader.GetOrdinal(id));
        }

        internal IdentityField<Guid?> GetNullableIdentityField(int id)
        {
            // A NULL text id takes the Guid path, so it gives the same empty field as a NULL Guid
            // column. On the Guid path the second argument passes the NULL flag
            // into the constructor's bool emptyIdIsNull, and the base GetGuid gives Guid.Empty for
            // NULL. DBValue then turns that back into DBNull.
            return DataReader.GetFieldType(id).Equals(typeof(string)) && !DataReader.IsDBNull(id) ? new IdentityField<Guid?>(new Guid(GetString(id))) : new IdentityField<Guid?>(GetGuid(id), DataReader.IsDBNull(id));
        }

        /// <summary>
        /// Retrieves a nullable <see cref="IdentityField"/> <see cref="Guid"/> with a name field.
        /// </summary>
        /// <param name="id">The column specifying the identifier.</param>
        /// <param name="name">The column specifying the name text of the object.</param>
        /// <returns>An <see cref="IdentityField"/> <see cref="Guid"/>.</returns>
        public IdentityField<Guid?> GetNullableIdentityField(string id, string name)
        {
            return GetNullableIdentityField(DataReader.GetOrdinal(id), DataReader.GetOrdinal(name));
        }

        internal virtual IdentityField<Guid?> GetNullableIdentityField(int id, int name)
        {
            // Same split as the single-column version: a NULL text id takes the Guid path, which
            // carries the NULL flag through as emptyIdIsNull.
            return DataReader.GetFieldType(id).Equals(typeof(string)) && !DataReader.IsDBNull(id) ? new IdentityField<Guid?>(new Guid(GetString(id)), GetString(name)) : new IdentityField<Guid?>(GetGuid(id), DataReader.IsDBNull(id), GetString(name));
        }

        /// <summary>
        /// Retrieves a nullable <see cref="IdentityField"/> <see cref="Guid"/> with a name and alternate name field.
        /// </summary>
        /// <param name="id">The column specifying the identifier.</param>
        /// <param name="name">The column specifying the name text of the object.</param>
        /// <param name="alternateName">The column specifying the alternate name text of the object.</param>
        /// <returns>An <see cref="IdentityField"/> <see cref="Guid"/>.</returns>
        public IdentityField<Guid?> GetNullableIdentityField(string id, string name, string alternateName)
        {
            return GetNullableIdentityField(DataReader.GetOrdinal(id), DataReader.GetOrdinal(name), DataReader.GetOrdinal(alternateName));
        }

        internal virtual IdentityField<Guid?> GetNullableIdentityField(int id, int name, int alternateName)
        {
            return DataReader.GetFieldType(id).Equals(typeof(string)) && !DataReader.IsDBNull(id) ? new IdentityField<Guid?>(new Guid(GetString(id)), GetString(name), GetString(alternateName)) : new IdentityField<Guid?>(GetGuid(id), DataReader.IsDBNull(id), GetString(name), GetString(alternateName));
        }

        /// <summary>
        /// Retrieves a nullable <see cref="IdentityField"/> <see cref="Guid"/> with a name , alternate name and full name field.
        /// </summary>
        /// <param name="id">The column specifying the identifier.</param>
        /// <param name="name">The column specifying the name text of the object.</param>
        /// <param name="alternateName">The column specifying the alternate name text of the object.</param>
        /// <param name="fullName">The column specifying the full name of the object.</param>
        /// <returns>An <see cref="IdentityField"/> <see cref="Guid"/>.</returns>
        public IdentityField<Guid?> GetNullableIdentityField(string id, string name, string alternateName, string fullName)
        {
            return GetNullableIdentityField(DataReader.GetOrdinal(id), DataReader.GetOrdinal(name), DataReader.GetOrdinal(alternateName), DataReader.GetOrdinal(fullName));
        }

        internal virtual IdentityField<Guid?> GetNullableIdentityField(int id, int name, int alternateName, int fullName)
        {
            return DataReader.GetFieldType(id).Equals(typeof(string)) && !DataReader.IsDBNull(id) ? new IdentityField<Guid?>(new Guid(GetString(id)), GetString(name), GetString(alternateName), GetString(fullName)) : new IdentityField<Guid?>(GetGuid(id), DataReader.IsDBNull(id), GetString(name), GetString(alternateName), GetString(fullName));
        }

        #endregion

        #region Strings

        /// <summary>
        /// Retrieves an <see cref="IdentityField"/> <see cref="String"/>.
        /// </summary>
        /// <param name="id">The column specifying the identifier.</param>
        /// <returns>An <see cref="IdentityField"/> <see cref="String"/>.</returns>
        public IdentityField<string> GetCodeField(string id)
        {
            // Passes emptyIdIsNull = false, so an empty code stays an empty string in DBValue
            // instead of becoming DBNull.
            return GetCodeField(DataReader.GetOrdinal(id), false);
        }

        /// <summary>
        /// Retrieves an <see cref="IdentityField"/> <see cref="String"/>.
        /// </summary>
        /// <param name="id">The column specifying the identifier.</param>
        /// <param name="emptyIdIsNull">Flag signifying whether an empty ID value is null.</param>
        /// <returns>An <see cref="IdentityField"/> <see cref="String"/>.</returns>
        public IdentityField<string> GetCodeField(string id, bool emptyIdIsNull)
        {
            return GetCodeField(DataReader.GetOrdinal(id), emptyIdIsNull);
        }

        /// <summary>
        /// Numeric and Guid ids are turned into text so that every code field holds a string id
        /// whatever the column type. The checks must stay in this order, with text as the fallback
        /// for any other type.
        /// </summary>
        internal IdentityField<string> GetCodeField(int id, bool emptyIdIsNull)
        {
            // If the Id is a Guid we need to convert it to a string.
            if (DataReader.GetFieldType(id).Equals(typeof(Guid))) return new IdentityField<string>(GetGuid(id).ToString(), emptyIdIsNull);

            // Int16 7 becomes "7". NULL numeric columns come through as "0" from the base reader,
            // not as empty.
            if (DataReader.GetFieldType(id).Equals(typeof(Int16))) return new IdentityField<string>(GetInt16(id).ToString(), emptyIdIsNull);

            if (DataReader.GetFieldType(id).Equals(typeof(Int32))) return new IdentityField<string>(GetInt32(id).ToString(), emptyIdIsNull);
            
            if (DataReader.GetFieldType(id).Equals(typeof(Int64))) return new IdentityField<string>(GetInt64(id).ToString(), emptyIdIsNull);
            
            // The fallback reads the column as a string, so a NULL here gives an empty string and
            // not null; with emptyIdIsNull set, DBValue turns that into DBNull.
            return new IdentityField<string>(GetString(id), emptyIdIsNull);
        }

        /// <summary>
        /// Retrieves an <see cref="IdentityField"/> <see cref="String"/> with a name field.
        /// </summary>
        /// <param name="id">The column specifying the identifier.</param>
        /// <param name="name">The column specifying the name text of the object.</param>
        /// <returns>An <see cref="IdentityField"/> <see cref="String"/>.</returns>
        public IdentityField<string> GetCodeField(string id, string name)
        {
            return GetCodeField(DataReader.GetOrdinal(id), false, DataReader.GetOrdinal(name));
        }

        /// <summary>
        /// Retrieves an <see cref="IdentityField"/> <see cref="String"/> with a name field.
        /// </summary>
        /// <param name="id">The column specifying the identifier.</param>
        /// <param name="emptyIdIsNull">Flag signifying whether an empty ID value is null.</param>
        /// <param name="name">The column specifying the name text of the object.</param>
        /// <returns>An <see cref="IdentityField"/> <see cref="String"/>.</returns>
        public IdentityField<string> GetCodeField(string id, bool emptyIdIsNull, string name)
        {
            return GetCodeField(DataReader.GetOrdinal(id), emptyIdIsNull, DataReader.GetOrdinal(name));
        }

        /// <summary>
        /// Same type dispatch as the single-column version, and the name column is read the same
        /// way on every branch.
        /// </summary>
        internal virtual IdentityField<string> GetCodeField(int id, bool emptyIdIsNull, int name)
        {
            // If the Id is a Guid we need to convert it to a string.
            if (DataReader.GetFieldType(id).Equals(typeof(Guid))) return new IdentityField<string>(GetGuid(id).ToString(), emptyIdIsNull, GetString(name));

            if (DataReader.GetFieldType(id).Equals(typeof(Int16))) return new IdentityField<string>(GetInt16(id).ToString(), emptyIdIsNull, GetString(name));

            if (DataReader.GetFieldType(id).Equals(typeof(Int32))) return new IdentityField<string>(GetInt32(id).ToString(), emptyIdIsNull, GetString(name));
            
            if (DataReader.GetFieldType(id).Equals(typeof(Int64))) return new IdentityField<string>(GetInt64(id).ToString(), emptyIdIsNull, GetString(name));
            
            return new IdentityField<string>(GetString(id), emptyIdIsNull, GetString(name));
        }

        /// <summary>
        /// Retrieves an <see cref="IdentityField"/> <see cref="String"/> with a name and alternate name field.
        /// </summary>
        /// <param name="id">The column specifying the identifier.</param>
        /// <param name="name">The column specifying the name text of the object.</param>
        /// <param name="alternateName">The column specifying the alternate name text of the object.</param>
        /// <returns>An <see cref="IdentityField"/> <see cref="String"/>.</returns>
        public IdentityField<string> GetCodeField(string id, string name, string alternateName)
        {
            return GetCodeField(DataReader.GetOrdinal(id), false, DataReader.GetOrdinal(name), DataReader.GetOrdinal(alternateName));
        }

        /// <summary>
        /// Retrieves an <see cref="IdentityField"/> <see cref="String"/> with a name and alternate name field.
        /// </summary>
        /// <param name="id">The column specifying the identifier.</param>
        /// <param name="emptyIdIsNull">Flag signifying whether an empty ID value is null.</param>
        /// <param name="name">The column specifying the name text of the object.</param>
        /// <param name="alternateName">The column specifying the alternate name text of the object.</param>
        /// <returns>An <see cref="IdentityField"/> <see cref="String"/>.</returns>
        public IdentityField<string> GetCodeField(string id, bool emptyIdIsNull, string name, string alternateName)
        {
            return GetCodeField(DataReader.GetOrdinal(id), emptyIdIsNull, DataReader.GetOrdinal(name), DataReader.GetOrdinal(alternateName));
        }

        internal virtual IdentityField<string> GetCodeField(int id, bool emptyIdIsNull, int name, int alternateName)
        {
            // If the Id is a Guid we need to convert it to a string.
            if (DataReader.GetFieldType(id).Equals(typeof(Guid))) return new IdentityField<string>(GetGuid(id).ToString(), emptyIdIsNull, GetString(name), GetString(alternateName));

            if (DataReader.GetFieldType(id).Equals(typeof(Int16))) return new IdentityField<string>(GetInt16(id).ToString(), emptyIdIsNull, GetString(name), GetString(alternateName));

            if (DataReader.GetFieldType(id).Equals(typeof(Int32))) return new IdentityField<string>(GetInt32(id).ToString(), emptyIdIsNull, GetString(name), GetString(alternateName));
            
            if (DataReader.GetFieldType(id).Equals(typeof(Int64))) return new IdentityField<string>(GetInt64(id).ToString(), emptyIdIsNull, GetString(name), GetString(alternateName));
            
            return new IdentityField<string>(GetString(id), emptyIdIsNull, GetString(name), GetString(alternateName));
        }

        #endregion

        #region Ints

        /// <summary>
        /// Retrieves an <see cref="IdentityField"/> <see cref="Int32"/>.
        /// </summary>
        /// <param name="id">The column specifying the identifier.</param>
        /// <returns>An <see cref="IdentityField"/> <see cref="Int32"/>.</returns>
        public IdentityField<int> GetKeyField(string id)
        {
            return GetKeyField(DataReader.GetOrdinal(id));
        }

        internal IdentityField<int> GetKeyField(int id)
        {
            // The base GetInt32 returns 0 for NULL, so a NULL key cannot be told apart from id 0
            // here; use GetNullableKeyField where NULL matters.
            return new IdentityField<int>(GetInt32(id));
        }

        /// <summary>
        /// Retrieves an <see cref="IdentityField"/> <see cref="Int32"/> with a name field.
        /// </summary>
        /// <param name="id">The column specifying the identifier.</param>
        /// <param name="name">The column specifying the name text of the object.</param>
        /// <returns>An <see cref="IdentityField"/> <see cref="Int32"/>.</returns>
        public IdentityField<int> GetKeyField(string id, string name)
        {
            return GetKeyField(DataReader.GetOrdinal(id), DataReader.GetOrdinal(name));
        }

        internal virtual IdentityField<int> GetKeyField(int id, int name)
        {
            return new IdentityField<int>(GetInt32(id), GetString(name));
        }

        /// <summary>
        /// Retrieves an <see cref="IdentityField"/> <see cref="Int32"/> with a name and alternate name field.
        /// </summary>
        /// <param name="id">The column specifying the identifier.</param>
        /// <param name="name">The column specifying the name text of the object.</param>
        /// <param name="alternateName">The column specifying the alternate name of the object.</param>
        /// <returns>>An <see cref="IdentityField"/> <see cref="Int32"/>.</returns>
        public IdentityField<int> GetKeyField(string id, string name, string alternateName)
        {
            return GetKeyField(DataReader.GetOrdinal(id), DataReader.GetOrdinal(name), DataReader.GetOrdinal(alternateName));
        }

        internal virtual IdentityField<int> GetKeyField(int id, int name, int alternateName)
        {
            return new IdentityField<int>(GetInt32(id), GetString(name), GetString(alternateName));
        }



        /// <summary>
        /// Retrieves a nullable <see cref="IdentityField"/> <see cref="Int32"/>.
        /// </summary>
        /// <param name="id">The column specifying the identifier.</param>
        /// <returns>An <see cref="IdentityField"/> <see cref="Int32"/>.</returns>
        public IdentityField<Int32?> GetNullableKeyField(string id)
        {
            return GetNullableKeyField(DataReader.GetOrdinal(id));
        }

        internal IdentityField<int?> GetNullableKeyField(int id)
        {
            // Uses the nullable primitive, so a NULL key gives a field whose Id is null and whose
            // IsEmpty is true.
            return new IdentityField<int?>(GetNullableInt32(id));
        }

        /// <summary>
        /// Retrieves a nullable <see cref="IdentityField"/> <see cref="Int32"/> with a name field.
        /// </summary>
        /// <param name="id">The column specifying the identifier.</param>
        /// <param name="name">The column specifying the name text of the object.</param>
        /// <returns>An <see cref="IdentityField"/> <see cref="Int32"/>.</returns>
        public IdentityField<int?> GetNullableKeyField(string id, string name)
        {
            return GetNullableKeyField(DataReader.GetOrdinal(id), DataReader.GetOrdinal(name));
        }

        internal virtual IdentityField<int?> GetNullableKeyField(int id, int name)
        {
            return new IdentityField<int?>(GetNullableInt32(id), GetString(name));
        }

        /// <summary>
        /// Retrieves a nullable <see cref="IdentityField"/> <see cref="Int32"/> with a name and alternate name field.
        /// </summary>
        /// <param name="id">The column specifying the identifier.</param>
        /// <param name="name">The column specifying the name text of the object.</param>
        /// <param name="alternateName">The column specifying the alternate name of the object.</param>
        /// <returns>>An <see cref="IdentityField"/> <see cref="Int32"/>.</returns>
        public IdentityField<int?> GetNullableKeyField(string id, string name, string alternateName)
        {
            return GetNullableKeyField(DataReader.GetOrdinal(id), DataReader.GetOrdinal(name), DataReader.GetOrdinal(alternateName));
        }

        internal virtual IdentityField<int?> GetNullableKeyField(int id, int name, int alternateName)
        {
            return new IdentityField<int?>(GetNullableInt32(id), GetString(name), GetString(alternateName));
        }

        #endregion

        #endregion
    }
}
