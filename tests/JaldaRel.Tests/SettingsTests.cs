/*
 * Tests that FTSettings and FTProfile keep their values across a save and a reload, and that a
 * profile falls back to the general settings for anything it does not set. Each test gets its own
 * settings path from TempFile and reads it through Load, so a missing, invalid or saved file all
 * go through the same Reload call.
 */
using System;
using System.IO;
using System.Linq;
using JaldaRel.Settings;
using SafePSTMonitor.Common.SpbClient.Data;
using SafePSTMonitor.Common.SpbClient.Data.Enums;
using Xunit;

namespace JaldaRel.Tests
{
    public class SettingsTests
    {
        /// <summary>
        /// A new GUID names the folder, so tests never share a file; only the folder is created, so
        /// the returned path starts out missing.
        /// </summary>
        private static string TempFile()
        {
            string folder = Path.Combine(Path.GetTempPath(), "settings-" + Guid.NewGuid());
            Directory.CreateDirectory(folder);
            return Path.Combine(folder, "Settings.config");
        }

        private static FTSettings Load(string path)
        {
            var settings = new FTSettings("SafePSTBackupTests", false);
            settings.Reload(path);
            return settings;
        }

        [Fact]
        public void SavedSettingsWithAnAddedProfileLoadBack()
        {
            string path = TempFile();
            FTSettings settings = Load(path);
            settings.DestinationPath = "/backup/all";
            // The profile is never added by hand; Single() below requires that building it from
            // GetSettings makes it the only saved profile.
            var profile = new FTProfile(settings.GetSettings, false, "Work");
            profile.DestinationPath = "/backup/work";
            profile.Scheduling = new Scheduling { Type = ScheduleType.Daily, Every = 2 };
            settings.Save(path, settings.GetSettings);

            FTSettings loaded = Load(path);
            FTProfile work = loaded.Profiles.Single();
            Assert.Equal("Work", work.Name);
            Assert.Equal("/backup/work", work.DestinationPath);
            Assert.Equal(ScheduleType.Daily, work.Scheduling.Type);
            Assert.Equal("/backup/all", loaded.DestinationPath);
        }

        [Fact]
        public void AProfileReadsWhatItDoesNotSetFromTheGeneralSettings()
        {
            string path = TempFile();
            FTSettings settings = Load(path);
            settings.SyncInLastMonths = 7;
            var profile = new FTProfile(settings.GetSettings, false, "Home");
            Assert.Equal(7, profile.SyncInLastMonths);
            // IsDefault takes the property name as a string and is true while the profile only
            // mirrors the general value.
            Assert.True(profile.IsDefault("SyncInLastMonths"));

            profile.SyncInLastMonths = 3;
            Assert.Equal(3, profile.SyncInLastMonths);
            // After the override the profile reads 3 while Default still reports the general value
            // 7.
            Assert.Equal(7, profile.Default.SyncInLastMonths);
            Assert.False(profile.IsDefault("SyncInLastMonths"));
        }

        [Fact]
        public void AMissingOrInvalidFileGivesTheDefaultsAndIsNoSettingsFile()
        {
            string path = TempFile();
            Assert.False(FTSettings.ValidSettingsFile(path));
            FTSettings missing = Load(path);
            Assert.Empty(missing.Profiles);
            Assert.Equal(missing.Default.DestinationPath, missing.DestinationPath);

            // Well-formed markup that is not a settings file must still be rejected and load with
            // no profiles.
            File.WriteAllText(path, "<html><body>not settings</body></html>");
            Assert.False(FTSettings.ValidSettingsFile(path));
            Assert.Empty(Load(path).Profiles);

            // Saving the defaults over the invalid content makes the same path valid.
            missing.Save(path, missing.GetSettings);
            Assert.True(FTSettings.ValidSettingsFile(path));
        }
    }
}
