/*
 * Appends timestamped, tab-separated lines to log files: a local log, an optional debug log and
 * per-profile server logs in a backup destination. Configure must run first, because until it sets
 * the folder LocalLogFile is null and WriteLine skips null paths, and because ConfigureDebug
 * builds the debug file name from the current appName. One lock serializes configuration, error
 * counters and each append-then-truncate step. Error, Information and Debug choose the target
 * files, Write adds the timestamp and level, and WriteLine appends and then calls Truncate to keep
 * each file under its limit.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace JaldaRel.Log
{
    /// <summary>
    /// The program's file log. The local log (and the debug log, when configured) lives in the folder
    /// given to Configure; a server log is written for a profile into its backup destination. A log
    /// file that grows past its limit (in megabytes) is cut down to its newest part.
    /// </summary>
    public static class FTLog
    {
        /// <summary>
        /// After this many errors in a row callers check whether the destination and stores are still there.
        /// </summary>
        private const int ConsecutiveErrLimit = 10;

        /// <summary>
        /// Guards the configuration fields, serverAppNames, the error counters and every append and
        /// truncate; Monitor locks are re-entrant, so Truncate may run while the caller already
        /// holds it.
        /// </summary>
        private static readonly object logLock = new object();
        /// <summary>
        /// Maps a profile name (null stored as the empty key) to the application name used in that
        /// profile's server log file name.
        /// </summary>
        private static readonly Dictionary<string, string> serverAppNames = new Dictionary<string, string>();

        /// <summary>
        /// Used in file names before Configure replaces it.
        /// </summary>
        private static string appName = "Application";
        private static string logFolder;
        private static string debugLogFile;
        /// <summary>
        /// Limits are kept in megabytes; Truncate converts them to bytes.
        /// </summary>
        private static long truncateWhenExceed;
        private static long truncateTo;

        public static string LogFolder
        {
            get { return logFolder; }
        }

        public static string LocalLogFile
        {
            // For example, folder C:\Logs and appName Agent give C:\Logs\Agent.log.
            get { return logFolder == null ? null : Path.Combine(logFolder, appName + ".log"); }
        }

        /// <summary>
        /// Has a public setter, so callers can reset it; Error only increments it.
        /// </summary>
        public static int ErrorCount { get; set; }

        /// <summary>
        /// Nothing in this class resets this counter, so it keeps rising until a caller sets it
        /// back to zero.
        /// </summary>
        public static int ConsecutiveErrCount { get; set; }

        public static bool ConsecutiveErrCountReached
        {
            get { return ConsecutiveErrCount >= ConsecutiveErrLimit; }
        }

        public static void Configure(string folder, string applicationName, int truncateWhenExceedMB, int truncateToMB)
        {
            lock (logLock)
            {
                logFolder = folder;
                appName = applicationName;
                truncateWhenExceed = truncateWhenExceedMB;
                truncateTo = truncateToMB;
                Directory.CreateDirectory(folder);
            }
        }

        public static void ConfigureDebug(string folder, int truncateWhenExceedMB, int truncateToMB)
        {
            lock (logLock)
            {
                Directory.CreateDirectory(folder);
                // Reads appName at this moment, so calling this before Configure names the file
                // after "Application"; later writes use the limits set by Configure.
                debugLogFile = Path.Combine(folder, appName + "_debug.log");
            }
        }

        public static void ConfigureServerListener(string destinationPath, string applicationName, string profileName, int truncWhenExceed, int truncTo)
        {
            lock (logLock)
            {
                // A later call for the same profile replaces the earlier name.
                serverAppNames[profileName ?? string.Empty] = applicationName;
            }
        }

        public static void Error(Exception ex)
        {
            Error(null, ex);
        }

        public static void Error(string message)
        {
            Error(message, null);
        }

        public static void Error(string message, Exception ex)
        {
            lock (logLock)
            {
                ErrorCount++;
                ConsecutiveErrCount++;
            }
            // With both message and exception null the logged text is empty; with both set it is
            // the message, a space, then the exception's ToString output.
            string text = message ?? string.Empty;
            if (ex != null)
            {
                text = (text.Length > 0 ? text + " " : string.Empty) + ex;
            }
            // The same error goes to the local log and, when one is configured, to the debug log;
            // a null debug path is skipped inside WriteLine.
            Write(LocalLogFile, "Error", text, truncateWhenExceed, truncateTo);
            Write(debugLogFile, "Error", text, truncateWhenExceed, truncateTo);
        }

        public static void Information(string message)
        {
            Write(LocalLogFile, "Information", message, truncateWhenExceed, truncateTo);
            Write(debugLogFile, "Information", message, truncateWhenExceed, truncateTo);
        }

        public static void Debug(string message)
        {
            // Goes only to the debug log, so nothing is written until ConfigureDebug has run.
            Write(debugLogFile, "Debug", message, truncateWhenExceed, truncateTo);
        }

        public static void ServerInformation(string message, string destinationPath, string profileName, int truncWhenExceed, int truncTo)
        {
            Write(ServerLogFile(destinationPath, profileName), "Information", message, truncWhenExceed, truncTo);
        }

        public static void ServerError(string message, string destinationPath, string profileName, int truncWhenExceed, int truncTo)
        {
            Write(ServerLogFile(destinationPath, profileName), "Error", message, truncWhenExceed, truncTo);
        }

        public static void EmptyLine()
        {
            // Writes a bare newline with no timestamp, to the local log only.
            WriteLine(LocalLogFile, string.Empty, truncateWhenExceed, truncateTo);
        }

        /// <summary>
        /// Cuts every log file in the folder that is larger than whenExceed megabytes down to its last truncateTo megabytes.
        /// </summary>
        public static void TruncateLogs(string folder, long whenExceed, long truncateToMB)
        {
            if (string.IsNullOrEmpty(folder) || !Directory.Exists(folder))
            {
                return;
            }
            lock (logLock)
            {
                foreach (string file in Directory.GetFiles(folder, "*.log"))
                {
                    // Runs under the same lock as appends, so no line is added to a file while it
                    // is being cut.
                    Truncate(file, whenExceed, truncateToMB);
                }
            }
        }

        public static void FlushAndDispose()
        {
            lock (logLock)
            {
                serverAppNames.Clear();
                // The local log keeps working afterwards; only the debug log and the profile name
                // mappings are cleared.
                debugLogFile = null;
            }
        }

        private static string ServerLogFile(string destinationPath, string profileName)
        {
            if (string.IsNullOrEmpty(destinationPath))
            {
                // Returning null makes WriteLine skip the write.
                return null;
            }
            string name;
            lock (logLock)
            {
                if (!serverAppNames.TryGetValue(profileName ?? string.Empty, out name))
                {
                    name = appName;
                }
            }
            if (!string.IsNullOrEmpty(profileName))
            {
                // For example, the stored name Agent and profile Work give
                // destination\Agent_Work.log; a null or empty profile gives destination\Agent.log.
                name += "_" + profileName;
            }
            return Path.Combine(destinationPath, name + ".log");
        }

        private static void Write(string file, string level, string message, long whenExceed, long truncTo)
        {
            WriteLine(file, string.Format("{0:yyyy-MM-dd HH:mm:ss}\t{1}\t{2}", DateTime.Now, level, message), whenExceed, truncTo);
        }

        private static void WriteLine(string file, string line, long whenExceed, long truncTo)
        {
            if (file == null)
            {
                return;
            }
            try
            {
                lock (logLock)
                {
                    // An IOException or UnauthorizedAccessException from the append or the
                    // truncation is caught and dropped, so a failed log write never reaches the
                    // caller.
                    File.AppendAllText(file, line + Environment.NewLine, Encoding.UTF8);
                    Truncate(file, whenExceed, truncTo);
                }
            }
            catch (IOException)
            {
            }
            catch (UnauthorizedAccessException)
            {
            }
        }

        private static void Truncate(string file, long whenExceedMB, long truncateToMB)
        {
            var info = new FileInfo(file);
            // A limit of zero or less turns truncation off.
            if (whenExceedMB <= 0 || !info.Exists || info.Length <= whenExceedMB * 1024 * 1024)
            {
                return;
            }
            // For example, a limit of 10 and a target of 2 turn a 10.5 MB file into its last
            // 2,097,152 bytes; keep never exceeds the file length.
            long keep = Math.Max(0, Math.Min(truncateToMB * 1024 * 1024, info.Length));
            byte[] tail = new byte[keep];
            using (var stream = new FileStream(file, FileMode.Open, FileAccess.Read))
            {
                stream.Seek(-keep, SeekOrigin.End);
                stream.Read(tail, 0, tail.Length);
            }
            // Rewrites the file with only the kept tail, dropping everything before it.
            File.WriteAllBytes(file, tail);
        }
    }
}
