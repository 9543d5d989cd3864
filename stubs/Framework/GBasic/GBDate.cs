// Stand-in for the framework's GBasic.GBDate: a date that may be null, with ISO 8601 conversion.
using System;
using System.Globalization;

namespace GBasic
{
    public partial class GBDate
    {
        private DateTime _value;

        /// <summary>A new GBDate is null until a value is set.</summary>
        public GBDate() { IsNull = true; }
        public GBDate(DateTime value) { Value = value; }

        private bool IsNull { get; set; }

        public DateTime Value
        {
            get { return _value; }
            set { _value = value; IsNull = false; }
        }

        public void SetDateTimeNull() { _value = DateTime.MinValue; IsNull = true; }

        public bool DateTimeIsNull() { return IsNull; }

        /// <summary>"yyyy-MM-ddTHH:mm:ss"; "" when null.</summary>
        public string ConvertToISO8601DateTime()
        {
            return IsNull ? "" : _value.ToString("yyyy-MM-dd'T'HH:mm:ss", CultureInfo.InvariantCulture);
        }

        /// <summary>Reads an ISO 8601 date or date-time (an offset or Z is turned into local time); False leaves the date unchanged.</summary>
        public bool ConvertFromISO8601DateTime(string text)
        {
            DateTime parsed;
            string[] formats = { "yyyy-MM-dd'T'HH:mm:ss", "yyyy-MM-dd'T'HH:mm:ss.FFFFFFF", "yyyy-MM-dd'T'HH:mm:ssK",
                                 "yyyy-MM-dd'T'HH:mm:ss.FFFFFFFK", "yyyy-MM-dd'T'HH:mm", "yyyy-MM-dd" };
            if (!DateTime.TryParseExact((text ?? "").Trim(), formats, CultureInfo.InvariantCulture, DateTimeStyles.None, out parsed))
                return false;
            Value = parsed;
            return true;
        }
    }
}
