using System;
using System.Collections.Generic;
using System.Linq;
using SafePSTMonitor.Common.SpbClient.Data.Enums;

namespace SafePSTMonitor.Common.SpbClient.Data
{
    /// <summary>
    /// When a profile is backed up. Every is minutes for Hourly, days for Daily and weeks for
    /// Weekly; a monthly schedule keeps its day in MonthDay and its time as the first of Times.
    /// </summary>
    public class Scheduling
    {
        public Scheduling()
        {
            Times = new List<time>();
        }

        public Scheduling(Scheduling other)
        {
            Type = other.Type;
            Every = other.Every;
            MonthDay = other.MonthDay;
            Days = other.Days;
            AttemptBackupWhenMissed = other.AttemptBackupWhenMissed;
            Times = other.Times.Select(x => new time(x)).ToList();
        }

        public ScheduleType Type { get; set; }

        public int? Every { get; set; }

        public int? MonthDay { get; set; }

        /// <summary>
        /// The days of a weekly schedule as names, e.g. "MONDAY, FRIDAY".
        /// </summary>
        public string Days { get; set; }

        public List<time> Times { get; set; }

        /// <summary>
        /// Only an explicit False turns the catch-up of a missed backup off.
        /// </summary>
        public bool? AttemptBackupWhenMissed { get; set; }

        public Enums.Days GetDays()
        {
            return string.IsNullOrEmpty(Days) ? Enums.Days.DAY : (Enums.Days)Enum.Parse(typeof(Enums.Days), Days, true);
        }

        public void SetDays(Enums.Days days)
        {
            Days = days.ToString();
        }

        public int GetDailyEvery()
        {
            return Every ?? 1;
        }

        public int GetWeeklyEvery()
        {
            return Every ?? 1;
        }

        public int GetMonthDay()
        {
            return MonthDay ?? 1;
        }

        public DateTime GetMonthlyTime(string defaultTime)
        {
            return Times.Count > 0 ? Times[0].GetTime(defaultTime) : new time().GetTime(defaultTime);
        }

        public void SetMonthlyTime(DateTime monthlyTime)
        {
            time time = new time { Selected = true };
            time.SetTime(monthlyTime);
            Times = new List<time> { time };
        }
    }
}
