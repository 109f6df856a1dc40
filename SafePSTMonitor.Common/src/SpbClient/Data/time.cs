using System;
using System.Globalization;

namespace SafePSTMonitor.Common.SpbClient.Data
{
    /// <summary>
    /// One time of day of a schedule, kept as "HH:mm:ss".
    /// </summary>
    public class time
    {
        public time()
        {
        }

        public time(time other)
        {
            Selected = other.Selected;
            Value = other.Value;
        }

        public bool Selected { get; set; }

        public string Value { get; set; }

        /// <summary>
        /// Today at the stored time, or at defaultTime when none is stored.
        /// </summary>
        public DateTime GetTime(string defaultTime)
        {
            return DateTime.Parse(string.IsNullOrEmpty(Value) ? defaultTime : Value, CultureInfo.InvariantCulture);
        }

        public void SetTime(DateTime time)
        {
            Value = time.ToString("HH:mm:ss", CultureInfo.InvariantCulture);
        }
    }
}
