/*
 * Unit tests for the filter hashes, the running average, the sync statistics, IP ranges, the
 * transfer speed test and the database provider. The statistics are static state, so that test
 * resets them at both ends. The database tests share one database file, created only once through
 * the lock in Init, and they keep their records apart with different profile names and new GUIDs.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.IO;
using System.Net;
using JaldaRel.Database;
using JaldaRel.Network;
using JaldaRel.OutlookFilters;
using JaldaRel.Stats;
using JaldaRel.Utils.SystemMonitor;
using SafePSTMonitor.Common.Data;
using Xunit;

namespace JaldaRel.Tests
{
    public class FilterTests
    {
        [Fact]
        public void EachFilterHashesItsSettingsAndCategoriesCountOnlyWhenExcluded()
        {
            var cats = new StringCollection { "Private" };
            var filters = new FTFilter[]
            {
                new FTMailsFilter(true, true, 6, false, null),
                new FTAppointmentsFilter(true, true, 6, false, null),
                new FTJournalFilter(true, true, 6, false, null),
                new FTContactsFilter(true, false, null),
                new FTTasksFilter(true, true, 6, false, null, true)
            };
            foreach (FTFilter filter in filters)
            {
                // Every filter kind yields a hash of exactly 32 hex digits.
                Assert.Matches("^[0-9a-fA-F]{32}$", filter.GetFilterHash());
            }
            // When the fourth argument is false, the categories do not affect the hash, so passing
            // the same list or null gives the same result.
            Assert.Equal(new FTMailsFilter(true, true, 6, false, cats).GetFilterHash(), filters[0].GetFilterHash());
            // When the fourth argument is true, the categories are part of the hash.
            Assert.NotEqual(new FTMailsFilter(true, true, 6, true, cats).GetFilterHash(), new FTMailsFilter(true, true, 6, true, null).GetFilterHash());
            // Changing 6 to 7 changes the hash for mails and, below, for tasks.
            Assert.NotEqual(new FTMailsFilter(true, true, 7, false, null).GetFilterHash(), filters[0].GetFilterHash());
            Assert.NotEqual(new FTTasksFilter(true, true, 7, false, null, true).GetFilterHash(), filters[4].GetFilterHash());
        }
    }

    public class SystemMonitorTests
    {
        [Fact]
        public void RunningAverageTakesTheNextValueAndRefusesAZeroCount()
        {
            // With a count of 2 the result is 15, halfway between 10 and 20. A count of 0 returns
            // 0 instead of dividing by zero.
            Assert.Equal(15, FTDebugHelper.GetAvg(10, 20, 2));
            Assert.Equal(0, FTDebugHelper.GetAvg(10, 20, 0));
        }
    }

    public class StatisticsTests
    {
        [Fact]
        public void TotalsAndStoreCountersAddUpAndSpeedsUseTheRunSpan()
        {
            FTStatistics.Reset();
            Guid store = Guid.NewGuid();
            // Store returns the same object for the same GUID and registers it in StoreStat, which
            // the Assert.Same below checks.
            FTStatistics.Store(store).NewItemsCount += 3;
            FTStatistics.Store(store).ChangedItemsCount += 2;
            FTStatistics.Store(store).DeletedItemsCount += 1;
            FTStatistics.Store(store).TotalFoldersCount = 30;
            Assert.Same(FTStatistics.Store(store), FTStatistics.StoreStat[store]);
            // The total is the sum of the three counters: 3 + 2 + 1 = 6.
            Assert.Equal(6, FTStatistics.Store(store).TotalItemsCount);

            FTStatistics.SyncStart = new DateTime(2026, 1, 1, 10, 0, 0);
            FTStatistics.SyncFinish = FTStatistics.SyncStart.AddMinutes(2.5);
            // 30 folders over 2.5 minutes gives 30 / 2.5 = 12 folders per minute.
            Assert.Equal(12f, FTStatistics.GetFolderSyncSpeed(FTStatistics.Store(store)));
            FTStatistics.SyncFinish = FTStatistics.SyncStart;
            // A zero-length run gives a speed of 0 instead of a division by zero.
            Assert.Equal(0f, FTStatistics.GetProcessedSyncSpeed(FTStatistics.Store(store)));

            FTStatistics.Reset();
            Assert.Empty(FTStatistics.StoreStat);
        }
    }

    public class NetworkTests
    {
        [Fact]
        public void RangesOfEachFormTellAnAddressInsideFromOneOutside()
        {
            // The same /24 range is written four ways: CIDR, wildcard, start-end with a dash, and
            // start/end with a slash.
            foreach (string range in new[] { "192.168.1.0/24", "192.168.1.*", "192.168.1.0-192.168.1.255", "192.168.1.0/192.168.1.255" })
            {
                var ipRange = new IPRange(range);
                Assert.True(ipRange.IsInRange(IPAddress.Parse("192.168.1.77")), range);
                Assert.False(ipRange.IsInRange(IPAddress.Parse("192.168.2.1")), range);
            }
            // A /32 range holds exactly one address.
            Assert.True(new IPRange("192.168.1.77/32").IsInRange(IPAddress.Parse("192.168.1.77")));
        }

        [Fact]
        public void TransferSpeedTestCopiesItsFileToTheFolderAndRemovesIt()
        {
            Directory.CreateDirectory(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "braveBex", "SafePSTBackup"));
            string destination = Path.Combine(Path.GetTempPath(), "speed-" + Guid.NewGuid());
            Directory.CreateDirectory(destination);

            var tests = new ConnectionTests(100, 50);
            // A 1 KB transfer with the value 60 succeeds, sets bytesPerSecond and leaves no file
            // in the folder.
            Assert.True(tests.TestTransferSpeed(destination, 1024, 60));
            Assert.True(tests.bytesPerSecond > 0);
            Assert.Empty(Directory.GetFiles(destination));
            // A 1 TiB transfer with the value 0 fails, and so does a folder that does not exist.
            Assert.False(tests.TestTransferSpeed(destination, 1024L * 1024 * 1024 * 1024, 0));
            Assert.False(tests.TestTransferSpeed(Path.Combine(destination, "missing"), 1024, 60));
        }
    }

    public class DatabaseTests
    {
        private static readonly object initLock = new object();
        private static bool initialised;

        internal static void Init()
        {
            // The lock makes sure concurrent callers create the database only once.
            lock (initLock)
            {
                if (!initialised)
                {
                    FTDbProvider.InitDB(Path.Combine(Path.GetTempPath(), "db-" + Guid.NewGuid(), "SafePSTBackup.db"));
                    initialised = true;
                }
            }
        }

        [Fact]
        public void InitDBCreatesTheSchemaAndARecordedRunReadsBack()
        {
            Init();
            var start = new DateTime(2026, 3, 1, 8, 0, 0);
            // A null id creates a new run record and returns its id. The second call passes that
            // id to record the finish time and status 1.
            long id = FTDbProvider.SetSyncInformation(null, true, "Work", false, start, DateTime.MinValue, 0);
            FTDbProvider.SetSyncInformation(id, true, "Work", false, start, start.AddMinutes(5), 1);

            DateTime syncStart, syncFinish;
            FTDbProvider.GetSyncInformation(true, "Work", false, out syncStart, out syncFinish);
            Assert.Equal(start, syncStart);
            Assert.Equal(start.AddMinutes(5), syncFinish);
            Assert.Equal(1, FTDbProvider.GetLastBackupSyncStatus("Work", false));
        }

        [Fact]
        public void FolderPairsCreateTheirStorePairAndStorePathsAreKept()
        {
            Init();
            Guid left = Guid.NewGuid(), right = Guid.NewGuid();
            // Adding one folder pair is enough for the store pair to be found through GetSyncID
            // and GetStorePairGUID. Entry IDs can be looked up from either side.
            FTDbProvider.AddFoldersMetadata("AA01", "BB01", left, right, -1, false);
            Assert.Equal("BB01", FTDbProvider.GetRightFolderEntryID("AA01", left, right));
            Assert.Equal("AA01", FTDbProvider.GetLeftFolderEntryID("BB01", left, right));
            Assert.True(FTDbProvider.GetSyncID(left, right) > 0);
            Assert.Equal(right, FTDbProvider.GetStorePairGUID(left));
            // Passing false looks up the pair from the right-hand store.
            Assert.Equal(left, FTDbProvider.GetStorePairGUID(right, false));

            // SetStorePath accepts a hex string key as well as a GUID.
            Assert.True(FTDbProvider.SetStorePath("0000ABCD", "/data/a.pst"));
            Assert.True(FTDbProvider.SetStorePath(left, "/data/left.pst"));
            Assert.Equal("/data/left.pst", FTDbProvider.GetStorePath(left));
            Assert.Equal(left, FTDbProvider.GetStoreGUID("/data/left.pst"));

            // A store hash kept for a path with a closing backslash is found again.
            FTDbProvider.SetStoreHash(@"C:\data\", "AB12", "Work");
            Assert.Equal("AB12", FTDbProvider.GetStoreHash(@"C:\data\", "Work"));
        }

        [Fact]
        public void SchedulesAndUnreportedLogsRoundTrip()
        {
            Init();
            var next = new DateTime(2026, 4, 2, 9, 30, 0);
            bool hasValue;
            FTDbProvider.SetSyncSchedule("Home", next, false);
            Assert.Equal(next, FTDbProvider.GetSyncSchedule("Home", false, out hasValue));
            Assert.True(hasValue);
            FTDbProvider.ResetSyncSchedule("Home", false);
            // After the reset the schedule reads back as the default DateTime.
            Assert.Equal(default(DateTime), FTDbProvider.GetSyncSchedule("Home", false, out hasValue));

            FTDbProvider.SetReport("Home", new LogReport { ReportTime = next, BackupStatus = ClientStatus.BackupCompleted, NewItems = 4, Duration = TimeSpan.FromSeconds(90.7) }, false);
            Assert.Equal(1, FTDbProvider.GetUnreportedCount("Home"));
            var logs = new Dictionary<string, List<LogReport>>();
            var ids = new List<int>();
            FTDbProvider.GetUnreportedLogs("Home", ref logs, ref ids);
            Assert.Equal(ClientStatus.BackupCompleted, logs["Home"][0].BackupStatus);
            // 90.7 seconds reads back as 90, so the fraction of a second is lost on the way
            // through the database.
            Assert.Equal(TimeSpan.FromSeconds(90), logs["Home"][0].Duration);
            // Marking the returned ids as reported brings the unreported count back to 0.
            FTDbProvider.SetReported(ids);
            Assert.Equal(0, FTDbProvider.GetUnreportedCount("Home"));
        }
    }
}
