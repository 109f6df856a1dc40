/*
 * Keeps process-wide sync counters as one running total plus a per-store entry keyed by store ID.
 * It turns any counter set into a per-minute rate using the shared SyncStart and SyncFinish times,
 * so callers set both times around a run before asking for a speed. Reset zeroes the totals and
 * drops every store entry but leaves both times as they were.
 */
namespace JaldaRel.Stats
{
    using System;
    using System.Collections.Generic;

    public static class FTStatistics
    {
        public static StatItem Totals = new StatItem();
        public static Dictionary<Guid, StatItem> StoreStat = new Dictionary<Guid, StatItem>();
        public static DateTime SyncStart;
        public static DateTime SyncFinish;

        /// <summary>
        /// Returns the store's existing entry, or adds a zeroed one on first use, so callers can
        /// increment counters without checking first.
        /// </summary>
        public static StatItem Store(Guid storeID)
        {
            if (StoreStat.ContainsKey(storeID))
            {
                return StoreStat[storeID];
            }
            StoreStat.Add(storeID, new StatItem());
            return StoreStat[storeID];
        }

        public static void Reset()
        {
            Totals.TotalFoldersCount = 0;
            Totals.NewItemsCount = 0;
            Totals.DeletedItemsCount = 0;
            Totals.ChangedItemsCount = 0;
            Totals.ErrItemsCount = 0;
            Totals.TotalItemsFoundCount = 0;
            Totals.TotalCustomFormsCount = 0;

            StoreStat.Clear();
        }

        /// <summary>
        /// Divides the folder count by the minutes between SyncStart and SyncFinish: 120 folders
        /// over 4 minutes gives 30. A zero or negative span, as when SyncFinish is still unset,
        /// yields 0.
        /// </summary>
        public static float GetFolderSyncSpeed(StatItem item)
        {
            TimeSpan ts = FTStatistics.SyncFinish - FTStatistics.SyncStart;
            float speed = 0;

            try
            {
                if (ts.TotalMinutes > 0)
                {
                    speed = item.TotalFoldersCount / (float)ts.TotalMinutes;
                }
            }
            catch
            {
                // Do nothing
            }

            return speed;
        }

        public static float GetScannedItemsSpeed(StatItem item)
        {
            TimeSpan ts = FTStatistics.SyncFinish - FTStatistics.SyncStart;
            float speed = 0;

            try
            {
                if (ts.TotalMinutes > 0)
                {
                    speed = item.TotalItemsFoundCount / (float)ts.TotalMinutes;
                }
            }
            catch
            {
                // Do nothing
            }

            return speed;
        }

        /// <summary>
        /// Uses the derived TotalItemsCount, so items counted only as found or as errors do not
        /// raise this rate.
        /// </summary>
        public static float GetProcessedSyncSpeed(StatItem item)
        {
            TimeSpan ts = FTStatistics.SyncFinish - FTStatistics.SyncStart;
            float speed = 0;

            try
            {
                if (ts.TotalMinutes > 0)
                {
                    speed = item.TotalItemsCount / (float)ts.TotalMinutes;
                }
            }
            catch
            {
                // Do nothing
            }

            return speed;
        }
    }
}
