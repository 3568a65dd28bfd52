// Stands in for CSLA .NET (not served by any registry): written from the platform's callers.
// SmartDate: a date that can be empty, with empty meaning the smallest or the largest date.
using System;

namespace Csla
{
    [Serializable]
    public struct SmartDate : IComparable, IFormattable
    {
        private DateTime _date;
        private bool _emptyIsMax;
        private string _format;

        /// <summary>An empty date; emptyIsMin says whether empty sorts before or after every date.</summary>
        public SmartDate(bool emptyIsMin)
        {
            _emptyIsMax = !emptyIsMin;
            _format = null;
            _date = emptyIsMin ? DateTime.MinValue : DateTime.MaxValue;
        }

        public SmartDate(DateTime value) : this(value, true) { }

        public SmartDate(DateTime value, bool emptyIsMin)
        {
            _emptyIsMax = !emptyIsMin;
            _format = null;
            _date = value;
        }

        public SmartDate(DateTime? value) : this(value, true) { }

        public SmartDate(DateTime? value, bool emptyIsMin) : this(emptyIsMin)
        {
            if (value.HasValue) _date = value.Value;
        }

        public SmartDate(string value) : this(value, true) { }

        public SmartDate(string value, bool emptyIsMin) : this(emptyIsMin) { Text = value; }

        public bool EmptyIsMin { get { return !_emptyIsMax; } }

        /// <summary>Empty when the date is the smallest (or, with EmptyIsMin False, the largest) date.</summary>
        public bool IsEmpty { get { return EmptyIsMin ? _date == DateTime.MinValue : _date == DateTime.MaxValue; } }

        public DateTime Date
        {
            get { return _date; }
            set { _date = value; }
        }

        public string FormatString
        {
            get { return _format ?? "d"; }
            set { _format = value; }
        }

        /// <summary>The date as text; an empty date is an empty string and an empty string is an empty date.</summary>
        public string Text
        {
            get { return IsEmpty ? string.Empty : _date.ToString(FormatString); }
            set
            {
                var text = value == null ? string.Empty : value.Trim();
                if (text.Length == 0) _date = EmptyIsMin ? DateTime.MinValue : DateTime.MaxValue;
                else if (text.Equals("t", StringComparison.OrdinalIgnoreCase) || text.Equals("today", StringComparison.OrdinalIgnoreCase)) _date = DateTime.Today;
                else _date = DateTime.Parse(text);
            }
        }

        public DateTime? ToNullableDate() { return IsEmpty ? (DateTime?)null : _date; }

        public override string ToString() { return Text; }

        public string ToString(string format, IFormatProvider provider) { return IsEmpty ? string.Empty : _date.ToString(format ?? FormatString, provider); }

        public string ToString(string format) { return IsEmpty ? string.Empty : _date.ToString(format); }

        /// <summary>Two empty dates are equal; an empty date sorts first when EmptyIsMin, else last.</summary>
        public int CompareTo(SmartDate value)
        {
            if (IsEmpty && value.IsEmpty) return 0;
            if (IsEmpty) return EmptyIsMin ? -1 : 1;
            if (value.IsEmpty) return value.EmptyIsMin ? 1 : -1;
            return _date.CompareTo(value._date);
        }

        public int CompareTo(object obj)
        {
            if (obj is SmartDate) return CompareTo((SmartDate)obj);
            if (obj is DateTime) return CompareTo(new SmartDate((DateTime)obj, EmptyIsMin));
            throw new ArgumentException("Value is not a date", "obj");
        }

        public override bool Equals(object obj)
        {
            if (obj is SmartDate) return CompareTo((SmartDate)obj) == 0;
            if (obj is DateTime) return CompareTo(new SmartDate((DateTime)obj, EmptyIsMin)) == 0;
            if (obj is string) return Text == (string)obj;
            return false;
        }

        public override int GetHashCode() { return IsEmpty ? 0 : _date.GetHashCode(); }

        public static implicit operator SmartDate(DateTime value) { return new SmartDate(value); }
        public static implicit operator DateTime(SmartDate value) { return value.Date; }
        public static implicit operator SmartDate(DateTime? value) { return new SmartDate(value); }
        public static implicit operator DateTime?(SmartDate value) { return value.ToNullableDate(); }
        public static bool operator ==(SmartDate a, SmartDate b) { return a.Equals(b); }
        public static bool operator !=(SmartDate a, SmartDate b) { return !a.Equals(b); }
        public static bool operator <(SmartDate a, SmartDate b) { return a.CompareTo(b) < 0; }
        public static bool operator >(SmartDate a, SmartDate b) { return a.CompareTo(b) > 0; }
        public static bool operator <=(SmartDate a, SmartDate b) { return a.CompareTo(b) <= 0; }
        public static bool operator >=(SmartDate a, SmartDate b) { return a.CompareTo(b) >= 0; }
    }
}
