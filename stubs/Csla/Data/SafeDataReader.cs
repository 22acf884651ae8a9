// Stand-in for CSLA 4.x (Csla.dll), written from the suite's callers: SafeDataReader, a data reader
// wrapper whose Get methods turn NULL into an empty value (empty string, Guid.Empty, false, 0,
// DateTime.MinValue, an empty SmartDate) and that reads columns by name.
using System;
using System.Data;

namespace Csla.Data
{
    /// <summary>
    /// Wraps an IDataReader and returns empty values for NULL columns.
    /// </summary>
    public class SafeDataReader : IDataReader
    {
        private readonly IDataReader _dataReader;

        public SafeDataReader(IDataReader dataReader)
        {
            _dataReader = dataReader;
        }

        /// <summary>The wrapped reader.</summary>
        protected IDataReader DataReader
        {
            get { return _dataReader; }
        }

        #region Null-safe getters

        public string GetString(string name)
        {
            return GetString(_dataReader.GetOrdinal(name));
        }

        public virtual string GetString(int i)
        {
            return _dataReader.IsDBNull(i) ? string.Empty : _dataReader.GetString(i);
        }

        public object GetValue(string name)
        {
            return GetValue(_dataReader.GetOrdinal(name));
        }

        /// <summary>The column value, or null for NULL.</summary>
        public virtual object GetValue(int i)
        {
            return _dataReader.IsDBNull(i) ? null : _dataReader.GetValue(i);
        }

        public int GetInt32(string name)
        {
            return GetInt32(_dataReader.GetOrdinal(name));
        }

        public virtual int GetInt32(int i)
        {
            return _dataReader.IsDBNull(i) ? 0 : _dataReader.GetInt32(i);
        }

        public double GetDouble(string name)
        {
            return GetDouble(_dataReader.GetOrdinal(name));
        }

        public virtual double GetDouble(int i)
        {
            return _dataReader.IsDBNull(i) ? 0 : _dataReader.GetDouble(i);
        }

        public SmartDate GetSmartDate(string name)
        {
            return GetSmartDate(_dataReader.GetOrdinal(name), true);
        }

        public virtual SmartDate GetSmartDate(int i)
        {
            return GetSmartDate(i, true);
        }

        public SmartDate GetSmartDate(string name, bool minIsEmpty)
        {
            return GetSmartDate(_dataReader.GetOrdinal(name), minIsEmpty);
        }

        /// <summary>The date, or an empty SmartDate for NULL.</summary>
        public virtual SmartDate GetSmartDate(int i, bool minIsEmpty)
        {
            return _dataReader.IsDBNull(i) ? new SmartDate(minIsEmpty) : new SmartDate(_dataReader.GetDateTime(i), minIsEmpty);
        }

        public Guid GetGuid(string name)
        {
            return GetGuid(_dataReader.GetOrdinal(name));
        }

        public virtual Guid GetGuid(int i)
        {
            return _dataReader.IsDBNull(i) ? Guid.Empty : _dataReader.GetGuid(i);
        }

        public bool Read()
        {
            return _dataReader.Read();
        }

        public bool NextResult()
        {
            return _dataReader.NextResult();
        }

        public void Close()
        {
            _dataReader.Close();
        }

        public int Depth
        {
            get { return _dataReader.Depth; }
        }

        public int FieldCount
        {
            get { return _dataReader.FieldCount; }
        }

        public bool GetBoolean(string name)
        {
            return GetBoolean(_dataReader.GetOrdinal(name));
        }

        public virtual bool GetBoolean(int i)
        {
            return !_dataReader.IsDBNull(i) && _dataReader.GetBoolean(i);
        }

        public byte GetByte(string name)
        {
            return GetByte(_dataReader.GetOrdinal(name));
        }

        public virtual byte GetByte(int i)
        {
            return _dataReader.IsDBNull(i) ? (byte)0 : _dataReader.GetByte(i);
        }

        public long GetBytes(string name, long fieldOffset, byte[] buffer, int bufferOffset, int length)
        {
            return GetBytes(_dataReader.GetOrdinal(name), fieldOffset, buffer, bufferOffset, length);
        }

        public virtual long GetBytes(int i, long fieldOffset, byte[] buffer, int bufferOffset, int length)
        {
            return _dataReader.IsDBNull(i) ? 0 : _dataReader.GetBytes(i, fieldOffset, buffer, bufferOffset, length);
        }

        public char GetChar(string name)
        {
            return GetChar(_dataReader.GetOrdinal(name));
        }

        public virtual char GetChar(int i)
        {
            if (_dataReader.IsDBNull(i))
                return char.MinValue;
            var buffer = new char[1];
            _dataReader.GetChars(i, 0, buffer, 0, 1);
            return buffer[0];
        }

        public long GetChars(string name, long fieldOffset, char[] buffer, int bufferOffset, int length)
        {
            return GetChars(_dataReader.GetOrdinal(name), fieldOffset, buffer, bufferOffset, length);
        }

        public virtual long GetChars(int i, long fieldOffset, char[] buffer, int bufferOffset, int length)
        {
            return _dataReader.IsDBNull(i) ? 0 : _dataReader.GetChars(i, fieldOffset, buffer, bufferOffset, length);
        }

        public IDataReader GetData(string name)
        {
            return GetData(_dataReader.GetOrdinal(name));
        }

        public virtual IDataReader GetData(int i)
        {
            return _dataReader.GetData(i);
        }

        public string GetDataTypeName(string name)
        {
            return GetDataTypeName(_dataReader.GetOrdinal(name));
        }

        public virtual string GetDataTypeName(int i)
        {
            return _dataReader.GetDataTypeName(i);
        }

        public DateTime GetDateTime(string name)
        {
            return GetDateTime(_dataReader.GetOrdinal(name));
        }

        public virtual DateTime GetDateTime(int i)
        {
            return _dataReader.IsDBNull(i) ? DateTime.MinValue : _dataReader.GetDateTime(i);
        }

        public decimal GetDecimal(string name)
        {
            return GetDecimal(_dataReader.GetOrdinal(name));
        }

        public virtual decimal GetDecimal(int i)
        {
            return _dataReader.IsDBNull(i) ? 0 : _dataReader.GetDecimal(i);
        }

        public Type GetFieldType(string name)
        {
            return GetFieldType(_dataReader.GetOrdinal(name));
        }

        public virtual Type GetFieldType(int i)
        {
            return _dataReader.GetFieldType(i);
        }

        public float GetFloat(string name)
        {
            return GetFloat(_dataReader.GetOrdinal(name));
        }

        public virtual float GetFloat(int i)
        {
            return _dataReader.IsDBNull(i) ? 0 : _dataReader.GetFloat(i);
        }

        public short GetInt16(string name)
        {
            return GetInt16(_dataReader.GetOrdinal(name));
        }

        public virtual short GetInt16(int i)
        {
            return _dataReader.IsDBNull(i) ? (short)0 : _dataReader.GetInt16(i);
        }

        public long GetInt64(string name)
        {
            return GetInt64(_dataReader.GetOrdinal(name));
        }

        public virtual long GetInt64(int i)
        {
            return _dataReader.IsDBNull(i) ? 0 : _dataReader.GetInt64(i);
        }

        public virtual string GetName(int i)
        {
            return _dataReader.GetName(i);
        }

        public int GetOrdinal(string name)
        {
            return _dataReader.GetOrdinal(name);
        }

        public DataTable GetSchemaTable()
        {
            return _dataReader.GetSchemaTable();
        }

        public int GetValues(object[] values)
        {
            return _dataReader.GetValues(values);
        }

        public bool IsClosed
        {
            get { return _dataReader.IsClosed; }
        }

        public bool IsDBNull(string name)
        {
            return IsDBNull(_dataReader.GetOrdinal(name));
        }

        public virtual bool IsDBNull(int i)
        {
            return _dataReader.IsDBNull(i);
        }

        public object this[string name]
        {
            get { return this[_dataReader.GetOrdinal(name)]; }
        }

        /// <summary>The column value, or null for NULL.</summary>
        public virtual object this[int i]
        {
            get { return _dataReader.IsDBNull(i) ? null : _dataReader[i]; }
        }

        public int RecordsAffected
        {
            get { return _dataReader.RecordsAffected; }
        }

        #endregion

        #region IDisposable

        private bool _disposed;

        protected virtual void Dispose(bool disposing)
        {
            if (!_disposed)
            {
                if (disposing)
                    _dataReader.Dispose();
                _disposed = true;
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        #endregion
    }
}
