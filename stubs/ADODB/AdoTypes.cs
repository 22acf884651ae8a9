// Stand-in for the ADODB COM library: conversions between ADO's types and values and SqlClient's.
using System;
using System.Data;
using System.Globalization;
using System.Reflection;

namespace ADODB
{
    static class AdoTypes
    {
        internal static SqlDbType ToSqlDbType(DataTypeEnum type)
        {
            switch (type)
            {
                case DataTypeEnum.adSmallInt: case DataTypeEnum.adUnsignedTinyInt: return SqlDbType.SmallInt;
                case DataTypeEnum.adInteger: case DataTypeEnum.adUnsignedSmallInt: return SqlDbType.Int;
                case DataTypeEnum.adBigInt: case DataTypeEnum.adUnsignedInt: return SqlDbType.BigInt;
                case DataTypeEnum.adTinyInt: return SqlDbType.TinyInt;
                case DataTypeEnum.adSingle: return SqlDbType.Real;
                case DataTypeEnum.adDouble: return SqlDbType.Float;
                case DataTypeEnum.adCurrency: return SqlDbType.Money;
                case DataTypeEnum.adDecimal: case DataTypeEnum.adNumeric: case DataTypeEnum.adVarNumeric:
                case DataTypeEnum.adUnsignedBigInt: return SqlDbType.Decimal;
                case DataTypeEnum.adDate: case DataTypeEnum.adDBDate: case DataTypeEnum.adDBTimeStamp:
                case DataTypeEnum.adFileTime: return SqlDbType.DateTime;
                case DataTypeEnum.adDBTime: return SqlDbType.Time;
                case DataTypeEnum.adBoolean: return SqlDbType.Bit;
                case DataTypeEnum.adGUID: return SqlDbType.UniqueIdentifier;
                case DataTypeEnum.adChar: return SqlDbType.Char;
                case DataTypeEnum.adVarChar: case DataTypeEnum.adLongVarChar: return SqlDbType.VarChar;
                case DataTypeEnum.adWChar: return SqlDbType.NChar;
                case DataTypeEnum.adBSTR: case DataTypeEnum.adVarWChar: case DataTypeEnum.adLongVarWChar: return SqlDbType.NVarChar;
                case DataTypeEnum.adBinary: return SqlDbType.Binary;
                case DataTypeEnum.adVarBinary: case DataTypeEnum.adLongVarBinary: return SqlDbType.VarBinary;
                default: return SqlDbType.Variant;
            }
        }

        internal static bool IsVariableLength(DataTypeEnum type)
        {
            var sqlType = ToSqlDbType(type);
            return sqlType == SqlDbType.VarChar || sqlType == SqlDbType.NVarChar || sqlType == SqlDbType.VarBinary
                || sqlType == SqlDbType.Char || sqlType == SqlDbType.NChar || sqlType == SqlDbType.Binary;
        }

        // The ADO type of a result column, from the SQL Server type name the reader reports.
        internal static DataTypeEnum FromSqlTypeName(string name)
        {
            switch ((name ?? "").ToLowerInvariant())
            {
                case "bigint": return DataTypeEnum.adBigInt;
                case "int": return DataTypeEnum.adInteger;
                case "smallint": return DataTypeEnum.adSmallInt;
                case "tinyint": return DataTypeEnum.adUnsignedTinyInt;
                case "bit": return DataTypeEnum.adBoolean;
                case "float": return DataTypeEnum.adDouble;
                case "real": return DataTypeEnum.adSingle;
                case "money": case "smallmoney": return DataTypeEnum.adCurrency;
                case "decimal": case "numeric": return DataTypeEnum.adNumeric;
                case "datetime": case "smalldatetime": case "datetime2": case "datetimeoffset": return DataTypeEnum.adDBTimeStamp;
                case "date": return DataTypeEnum.adDBDate;
                case "time": return DataTypeEnum.adDBTime;
                case "uniqueidentifier": return DataTypeEnum.adGUID;
                case "char": return DataTypeEnum.adChar;
                case "varchar": return DataTypeEnum.adVarChar;
                case "text": return DataTypeEnum.adLongVarChar;
                case "nchar": return DataTypeEnum.adWChar;
                case "nvarchar": case "xml": case "sysname": return DataTypeEnum.adVarWChar;
                case "ntext": return DataTypeEnum.adLongVarWChar;
                case "binary": case "timestamp": case "rowversion": return DataTypeEnum.adBinary;
                case "varbinary": return DataTypeEnum.adVarBinary;
                case "image": return DataTypeEnum.adLongVarBinary;
                default: return DataTypeEnum.adVariant;
            }
        }

        // A value read from SQL Server as ADO hands it to VB: a uniqueidentifier is the text
        // "{XXXXXXXX-XXXX-XXXX-XXXX-XXXXXXXXXXXX}", NULL is DBNull.
        internal static object FromSql(object value)
        {
            if (value == null) return DBNull.Value;
            if (value is Guid guid) return guid.ToString("B").ToUpperInvariant();
            if (value is DateTimeOffset offset) return offset.DateTime;
            if (value is TimeSpan time) return new DateTime(1899, 12, 30).Add(time);
            return value;
        }

        internal static bool IsEmpty(object value) => value == null || value is Missing || value is DBNull;

        // A VB value as the parameter of the given ADO type. Nothing, Missing and DBNull are NULL; a
        // Field hands on its Value, as a COM field did through its default member.
        internal static object ToSql(DataTypeEnum type, object value)
        {
            if (value is Field field) value = field.Value;
            if (IsEmpty(value)) return DBNull.Value;
            var culture = CultureInfo.CurrentCulture;
            switch (ToSqlDbType(type))
            {
                case SqlDbType.UniqueIdentifier:
                    return value is Guid ? value : new Guid(Convert.ToString(value, culture).Trim());
                case SqlDbType.Bit:
                    if (value is string text)
                    {
                        if (bool.TryParse(text, out var flag)) return flag;
                        return Convert.ToDouble(text, culture) != 0;
                    }
                    return Convert.ToBoolean(value, culture);
                case SqlDbType.SmallInt: return Convert.ToInt16(value, culture);
                case SqlDbType.Int: return Convert.ToInt32(value, culture);
                case SqlDbType.BigInt: return Convert.ToInt64(value, culture);
                case SqlDbType.TinyInt: return Convert.ToByte(value, culture);
                case SqlDbType.Real: return Convert.ToSingle(value, culture);
                case SqlDbType.Float: return Convert.ToDouble(value, culture);
                case SqlDbType.Money: case SqlDbType.Decimal: return Convert.ToDecimal(value, culture);
                case SqlDbType.DateTime:
                    var date = Convert.ToDateTime(value, culture);
                    // COM marshals .NET's zero date as OLE date 0, which is 30 December 1899.
                    return date.Ticks == 0 ? new DateTime(1899, 12, 30) : date;
                case SqlDbType.Time:
                    return value is DateTime clock ? clock.TimeOfDay : value;
                case SqlDbType.Char: case SqlDbType.VarChar: case SqlDbType.NChar: case SqlDbType.NVarChar:
                    return value is string ? value : Convert.ToString(value, culture);
                default:
                    return value;
            }
        }
    }
}
