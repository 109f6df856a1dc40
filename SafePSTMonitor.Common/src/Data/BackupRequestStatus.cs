namespace SafePSTMonitor.Common.Data
{
    /// <summary>
    /// Why a backup was started. None (0) is an ordinary start from the menu, the schedule or the
    /// path checker; Empty is its other name. The admin values come from the monitoring service.
    /// </summary>
    public enum BackupRequestStatus
    {
        None = 0,
        AdminBackup,
        AdminBackupNotOnNetwork,
        Empty = None
    }
}
