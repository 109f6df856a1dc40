using System;

namespace SafePSTMonitor.Common.SpbClient.Data.Enums
{
    /// <summary>
    /// What a profile does. Only Daily profiles are started by the scheduler;
    /// BackupDailyAtTimeSpan is the older name of Daily.
    /// </summary>
    public enum BackupType
    {
        None,
        Backup,
        Daily,
        Exchange,
        BackupDailyAtTimeSpan = Daily
    }

    /// <summary>
    /// Hourly counts Every in minutes, Daily in days, Weekly in weeks. Minutes and Days are the
    /// names the converted legacy schedule is written with; they are the same schedules as
    /// Hourly and Daily.
    /// </summary>
    public enum ScheduleType
    {
        Hourly,
        Daily,
        Weekly,
        Monthly,
        Minutes = Hourly,
        Days = Daily
    }

    /// <summary>
    /// Days of a weekly schedule. DAY is no day chosen, which the history dialog shows as
    /// WEEKDAYS.
    /// </summary>
    [Flags]
    public enum Days
    {
        DAY = 0,
        SUNDAY = 1,
        MONDAY = 2,
        TUESDAY = 4,
        WEDNESDAY = 8,
        THURSDAY = 16,
        FRIDAY = 32,
        SATURDAY = 64,
        WEEKDAYS = MONDAY | TUESDAY | WEDNESDAY | THURSDAY | FRIDAY
    }

    public enum SkipBackup
    {
        No,
        Yes,
        Prompt
    }

    /// <summary>
    /// Network is the entry that applies to the destinations inside the IP ranges it lists.
    /// </summary>
    public enum ConnectionType
    {
        LAN,
        WAN,
        Other,
        Network
    }

    public enum PasswordMode
    {
        AskAndStore,
        Save
    }
}
