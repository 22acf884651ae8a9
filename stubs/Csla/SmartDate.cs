// Stand-in for CSLA 4.x (Csla.dll), written from the suite's callers: SmartDate, a date that can be
// empty. An empty date reads as DateTime.MinValue (or MaxValue when empty means "max"), shows as
// an empty string and goes to the database as DBNull (DBValue). Text accepts "", "t"/"today",
// "+"/"tomorrow", "-"/"yesterday" or any date DateTime can parse.
using System;
using System.Globalization;

namespace Csla
{
    /// <summary>
    /// A date that can be empty.
    /// </summary>
    [Serializable]
    public struct SmartDate : IComparable, IComparable<SmartDate>, IEquatable<SmartDate>, IFormattable, ISmartField
    {
        /// <summary>Which end of the date range stands for an empty date.</summary>
        public enum EmptyValue
        {
            MinDate,
            MaxDate,
            /// <summary>The same as MinDate.</summary>
            MinValue = MinDate
        }

        private DateTime _date;
        private bool _emptyIsMax;
        private string _format;

        public SmartDate(bool emptyIsMin)
        {
            _emptyIsMax = !emptyIsMin;
            _format = null;
            _date = emptyIsMin ? DateTime.MinValue : DateTime.MaxValue;
        }

        public SmartDate(EmptyValue emptyValue)
            : this(emptyValue != EmptyValue.MaxDate)
        {
        }

        public SmartDate(DateTime value)
            : this(value, true)
        {
        }

        public SmartDate(DateTime value, bool emptyIsMin)
        {
            _emptyIsMax = !emptyIsMin;
            _format = null;
            _date = value;
        }

        public SmartDate(DateTime value, EmptyValue emptyValue)
            : this(value, emptyValue != EmptyValue.MaxDate)
        {
        }

        public SmartDate(DateTime? value)
            : this(value, true)
        {
        }

        public SmartDate(DateTime? value, bool emptyIsMin)
            : this(emptyIsMin)
        {
            if (value.HasValue)
                _date = value.Value;
        }

        public SmartDate(DateTimeOffset value)
            : this(value.DateTime, true)
        {
        }

        public SmartDate(string value)
            : this(value, true)
        {
        }

        public SmartDate(string value, bool emptyIsMin)
            : this(emptyIsMin)
        {
            _date = StringToDate(value, emptyIsMin);
        }

        public SmartDate(string value, EmptyValue emptyValue)
            : this(value, emptyValue != EmptyValue.MaxDate)
        {
        }

        #region Properties

        /// <summary>True when an empty date stands for the smallest date.</summary>
        public bool EmptyIsMin
        {
            get { return !_emptyIsMax; }
        }

        public bool IsEmpty
        {
            get { return _emptyIsMax ? _date == DateTime.MaxValue : _date == DateTime.MinValue; }
        }

        /// <summary>The date; MinValue (or MaxValue) when empty.</summary>
        public DateTime Date
        {
            get { return _date; }
            set { _date = value; }
        }

        /// <summary>The format of Text and ToString ("d" unless set).</summary>
        public string FormatString
        {
            get { return _format ?? "d"; }
            set { _format = value; }
        }

        /// <summary>The date as text, empty for an empty date; setting it parses the text.</summary>
        public string Text
        {
            get { return IsEmpty ? string.Empty : _date.ToString(FormatString); }
            set { _date = StringToDate(value, EmptyIsMin); }
        }

        /// <summary>The value to store in the database: DBNull for an empty date.</summary>
        public object DBValue
        {
            get { return IsEmpty ? (object)DBNull.Value : _date; }
        }

        public static SmartDate Today
        {
            get { return new SmartDate(DateTime.Today); }
        }

        #endregion

        #region Parsing and text

        public static SmartDate Parse(string value)
        {
            return new SmartDate(value);
        }

        public static SmartDate Parse(string value, bool emptyIsMin)
        {
            return new SmartDate(value, emptyIsMin);
        }

        /// <summary>Parses the text into result; false (and result unchanged) when it is not a date.</summary>
        public static bool TryParse(string value, ref SmartDate result)
        {
            return TryParse(value, result.EmptyIsMin, ref result);
        }

        public static bool TryParse(string value, bool emptyIsMin, ref SmartDate result)
        {
            DateTime date;
            if (!TryStringToDate(value, emptyIsMin, out date))
                return false;
            result = new SmartDate(date, emptyIsMin);
            return true;
        }

        public static DateTime StringToDate(string value, bool emptyIsMin)
        {
            DateTime date;
            if (!TryStringToDate(value, emptyIsMin, out date))
                throw new ArgumentException(Properties.Resources.StringToDateException);
            return date;
        }

        private static bool TryStringToDate(string value, bool emptyIsMin, out DateTime date)
        {
            var text = value == null ? string.Empty : value.Trim();
            // The shortcut words here ("t", "today", "y", "yesterday", "tom", "tomorrow") are
            // fixed English strings in this stub. CSLA reads these words from its localized
            // resources instead, so in CSLA the accepted words follow the current UI culture. The
            // symbols ".", "-" and "+" are fixed in both.
            switch (text.ToLowerInvariant())
            {
                case "":
                    date = emptyIsMin ? DateTime.MinValue : DateTime.MaxValue;
                    return true;
                case "t":
                case "today":
                case ".":
                    date = DateTime.Today;
                    return true;
                case "y":
                case "yesterday":
                case "-":
                    date = DateTime.Today.AddDays(-1);
                    return true;
                case "tom":
                case "tomorrow":
                case "+":
                    date = DateTime.Today.AddDays(1);
                    return true;
            }
            return DateTime.TryParse(text, out date);
        }

        public override string ToString()
        {
            return Text;
        }

        public string ToString(string format)
        {
            if (string.IsNullOrEmpty(format))
                return ToString();
            return IsEmpty ? string.Empty : _date.ToString(format);
        }

        public string ToString(string format, IFormatProvider formatProvider)
        {
            if (string.IsNullOrEmpty(format))
                format = FormatString;
            return IsEmpty ? string.Empty : _date.ToString(format, formatProvider);
        }

        #endregion

        #region Arithmetic

        public DateTime Add(TimeSpan value)
        {
            return IsEmpty ? _date : _date.Add(value);
        }

        public DateTime Subtract(TimeSpan value)
        {
            return IsEmpty ? _date : _date.Subtract(value);
        }

        public TimeSpan Subtract(DateTime value)
        {
            return IsEmpty ? TimeSpan.Zero : _date.Subtract(value);
        }

        public static SmartDate operator +(SmartDate start, TimeSpan span)
        {
            return new SmartDate(start.Add(span), start.EmptyIsMin);
        }

        public static SmartDate operator -(SmartDate start, TimeSpan span)
        {
            return new SmartDate(start.Subtract(span), start.EmptyIsMin);
        }

        public static TimeSpan operator -(SmartDate start, SmartDate finish)
        {
            return start.Subtract(finish.Date);
        }

        #endregion

        #region Comparison

        public int CompareTo(SmartDate value)
        {
            if (IsEmpty && value.IsEmpty)
                return 0;
            return _date.CompareTo(value._date);
        }

        public int CompareTo(object obj)
        {
            if (obj is SmartDate)
                return CompareTo((SmartDate)obj);
            if (obj is DateTime)
                return CompareTo(new SmartDate((DateTime)obj, EmptyIsMin));
            throw new ArgumentException(Properties.Resources.ValueNotSmartDateException);
        }

        public bool Equals(SmartDate other)
        {
            return (IsEmpty && other.IsEmpty) || _date == other._date;
        }

        /// <summary>
        /// Equal to a SmartDate or DateTime with the same date, to a string with the same text,
        /// or to EmptyValue.MinDate / MaxDate when the date is empty that way.
        /// </summary>
        public override bool Equals(object obj)
        {
            if (obj is SmartDate)
                return Equals((SmartDate)obj);
            if (obj is DateTime)
                return _date == (DateTime)obj;
            if (obj is EmptyValue)
                return (EmptyValue)obj == EmptyValue.MaxDate ? _date == DateTime.MaxValue : _date == DateTime.MinValue;
            var text = obj as string;
            if (text != null)
                return Equals(new SmartDate(text, EmptyIsMin));
            return false;
        }

        public override int GetHashCode()
        {
            return IsEmpty ? 0 : _date.GetHashCode();
        }

        public static bool operator ==(SmartDate obj1, SmartDate obj2)
        {
            return obj1.Equals(obj2);
        }

        public static bool operator !=(SmartDate obj1, SmartDate obj2)
        {
            return !obj1.Equals(obj2);
        }

        public static bool operator >(SmartDate obj1, SmartDate obj2)
        {
            return obj1.CompareTo(obj2) > 0;
        }

        public static bool operator <(SmartDate obj1, SmartDate obj2)
        {
            return obj1.CompareTo(obj2) < 0;
        }

        public static bool operator >=(SmartDate obj1, SmartDate obj2)
        {
            return obj1.CompareTo(obj2) >= 0;
        }

        public static bool operator <=(SmartDate obj1, SmartDate obj2)
        {
            return obj1.CompareTo(obj2) <= 0;
        }

        // Comparisons with a DateTime compare the dates.

        public static bool operator ==(SmartDate obj1, DateTime obj2)
        {
            return obj1.Equals(new SmartDate(obj2, obj1.EmptyIsMin));
        }

        public static bool operator ==(DateTime obj1, SmartDate obj2)
        {
            return new SmartDate(obj1, obj2.EmptyIsMin).Equals(obj2);
        }

        public static bool operator !=(SmartDate obj1, DateTime obj2)
        {
            return !obj1.Equals(new SmartDate(obj2, obj1.EmptyIsMin));
        }

        public static bool operator !=(DateTime obj1, SmartDate obj2)
        {
            return !new SmartDate(obj1, obj2.EmptyIsMin).Equals(obj2);
        }

        public static bool operator >(SmartDate obj1, DateTime obj2)
        {
            return obj1.CompareTo(new SmartDate(obj2, obj1.EmptyIsMin)) > 0;
        }

        public static bool operator >(DateTime obj1, SmartDate obj2)
        {
            return new SmartDate(obj1, obj2.EmptyIsMin).CompareTo(obj2) > 0;
        }

        public static bool operator <(SmartDate obj1, DateTime obj2)
        {
            return obj1.CompareTo(new SmartDate(obj2, obj1.EmptyIsMin)) < 0;
        }

        public static bool operator <(DateTime obj1, SmartDate obj2)
        {
            return new SmartDate(obj1, obj2.EmptyIsMin).CompareTo(obj2) < 0;
        }

        public static bool operator >=(SmartDate obj1, DateTime obj2)
        {
            return obj1.CompareTo(new SmartDate(obj2, obj1.EmptyIsMin)) >= 0;
        }

        public static bool operator >=(DateTime obj1, SmartDate obj2)
        {
            return new SmartDate(obj1, obj2.EmptyIsMin).CompareTo(obj2) >= 0;
        }

        public static bool operator <=(SmartDate obj1, DateTime obj2)
        {
            return obj1.CompareTo(new SmartDate(obj2, obj1.EmptyIsMin)) <= 0;
        }

        public static bool operator <=(DateTime obj1, SmartDate obj2)
        {
            return new SmartDate(obj1, obj2.EmptyIsMin).CompareTo(obj2) <= 0;
        }

        // A null SmartDate? compares as C# lifted operators do: equal to nothing, ordered with nothing.

        public static bool operator ==(SmartDate? obj1, SmartDate obj2)
        {
            return obj1.HasValue && obj1.Value.Equals(obj2);
        }

        public static bool operator !=(SmartDate? obj1, SmartDate obj2)
        {
            return !obj1.HasValue || !obj1.Value.Equals(obj2);
        }

        public static bool operator >(SmartDate? obj1, SmartDate obj2)
        {
            return obj1.HasValue && obj1.Value.CompareTo(obj2) > 0;
        }

        public static bool operator <(SmartDate? obj1, SmartDate obj2)
        {
            return obj1.HasValue && obj1.Value.CompareTo(obj2) < 0;
        }

        public static bool operator >=(SmartDate? obj1, SmartDate obj2)
        {
            return obj1.HasValue && obj1.Value.CompareTo(obj2) >= 0;
        }

        public static bool operator <=(SmartDate? obj1, SmartDate obj2)
        {
            return obj1.HasValue && obj1.Value.CompareTo(obj2) <= 0;
        }

        #endregion

        #region Conversions

        public static implicit operator SmartDate(DateTime value)
        {
            return new SmartDate(value);
        }

        public static explicit operator SmartDate(DateTime? value)
        {
            return new SmartDate(value);
        }

        /// <summary>Parses the text; null or empty text gives an empty date.</summary>
        public static implicit operator SmartDate(string value)
        {
            return new SmartDate(value);
        }

        /// <summary>The date; MinValue (or MaxValue) when empty.</summary>
        public static implicit operator DateTime(SmartDate value)
        {
            return value.Date;
        }

        /// <summary>The date, or null when empty.</summary>
        public static implicit operator DateTime?(SmartDate value)
        {
            return value.IsEmpty ? (DateTime?)null : value.Date;
        }

        /// <summary>The date's text, empty when the date is empty.</summary>
        public static implicit operator string(SmartDate value)
        {
            return value.Text;
        }

        #endregion
    }
}
