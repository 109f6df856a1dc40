/*
 * Times the copy of a local test file to a destination folder, on a BackgroundWorker thread. The
 * constructor creates the test file under the user's ApplicationData folder if it is missing.
 * StartMonitor sets the Busy flag and launches OnDoWork, which copies the file with AlphaFS
 * File.Copy and records the duration, while a progress callback lets CancelAsync stop the copy
 * part-way. GetElapsedTime reports the live time while copying, the fixed duration after success,
 * and zero before the start or after a failure. CleanUp deletes the copied file; it runs when the
 * worker completes and can also be called directly.
 */
using System;
using System.ComponentModel;
using System.IO;
using System.Threading;
using Alphaleonis.Win32.Filesystem;
using File = Alphaleonis.Win32.Filesystem.File;
using FileInfo = Alphaleonis.Win32.Filesystem.FileInfo;
using Path = Alphaleonis.Win32.Filesystem.Path;

namespace JaldaRel.Network
{
    public class SpeedTester : BackgroundWorker 
    {
        private readonly String _testFile;
        private readonly String _destinationTestFile;
        private readonly String _destinationPath;
        private TimeSpan _copyDuration;
        private DateTime _startTime = DateTime.MinValue;
        private Boolean _busy;

        public SpeedTester(String path)
        {
            // Sets the priority of the constructing thread, not of the thread-pool thread that
            // runs OnDoWork.
            Thread.CurrentThread.Priority = ThreadPriority.Highest;
            WorkerReportsProgress = true;
            WorkerSupportsCancellation = true;
            _copyDuration = new TimeSpan(0);

            _destinationPath = path;
            _testFile = Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
                @"braveBex\SafePSTBackup\spb_connection_test.dat");


            // An existing file is reused whatever its size, which is why callers read its length
            // with GetTestFileSize instead of assuming 5 MB.
            if (File.Exists(_testFile) == false)
            {
                CreateTestFile(_testFile, 5);
            }

            // The copy keeps the same file name in the destination folder.
            _destinationTestFile = Path.Combine(_destinationPath, Path.GetFileName(_testFile));
        }

        
        /// <summary>
        /// Unlike IsBusy, this flag is set by StartMonitor before RunWorkerAsync, so callers that
        /// poll it see true at once. OnDoWork clears it when the copy ends, before the completion
        /// callback runs.
        /// </summary>
        public Boolean Busy
        {
            get
            {
              if(_busy == true)
              {
                  return true;
              }
              return false;
            }
        }
        public void StartMonitor()
        {
            try
            {
                if (IsBusy == false)
                {
                    _busy = true;
                    RunWorkerAsync();
                }
            }
            catch (Exception)
            {
            }
        }

        public void StopMonitor()
        {
            try
            {
                if (IsBusy)
                {
                    CancelAsync();
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Returns, in order of preference: the stored duration after a successful copy, then the
        /// time since the copy started while it runs, then zero.
        /// </summary>
        public TimeSpan GetElapsedTime()
        {
            if (_copyDuration.Ticks > 0)
                return _copyDuration;

            if(_startTime != DateTime.MinValue)
                return DateTime.Now - _startTime;
            
            return new TimeSpan(0);
        }

        public Int64 GetTestFileSize()
        {
            var fi = new FileInfo(_testFile);
            return fi.Length;
        }

        /// <summary>
        /// Does not call base.OnDoWork, so handlers attached to DoWork are not raised. Any
        /// exception from the copy is caught here, so the worker completes without an error result.
        /// </summary>
        protected override void OnDoWork(DoWorkEventArgs e)
        {
            _busy = true;
            try
            {
                _startTime = DateTime.Now;
                File.Copy(_testFile, _destinationTestFile, CopyOptions.None, ProgressRoutine, null);
                // Not reached when the copy throws or is cancelled; the catch then clears
                // _startTime so GetElapsedTime returns 0.
                _copyDuration = DateTime.Now - _startTime;
            }
            catch (Exception)
            {
                _startTime = DateTime.MinValue;
            }

            _busy = false;
        }
        
        /// <summary>
        /// Does not call the base method, so RunWorkerCompleted handlers are not raised; the copied
        /// file is deleted instead.
        /// </summary>
        protected override void OnRunWorkerCompleted(RunWorkerCompletedEventArgs e)
        {
            CleanUp();
        }

        /// <summary>
        /// Called by File.Copy during the transfer; returning Cancel once CancellationPending is
        /// set makes the copy stop.
        /// </summary>
        private CopyMoveProgressResult ProgressRoutine(
            long totalfilesize,
            long totalbytestransferred,
            long streamsize,
            long streambytestransferred,
            uint streamnumber,
            CopyMoveProgressCallbackReason callbackreason,
            object userdata)
        {
            if (CancellationPending)
                return CopyMoveProgressResult.Cancel;

            return CopyMoveProgressResult.Continue;
        }

        private void CreateTestFile(String path, Int32 sizeInMb)
        {
            // The size is clamped to 1 to 50 MB; the constructor's 5 gives 5,242,880 bytes.
            const int maxSize = 50;
            const int minSize = 1;
            if (sizeInMb > maxSize)
                sizeInMb = maxSize;
            if (sizeInMb < minSize)
                sizeInMb = minSize;
            var size = sizeInMb * 1024 * 1024;

            using (var fs = new FileStream(path, FileMode.Create))
            {
                // Marks the file hidden and system while the stream is still open.
                System.IO.File.SetAttributes(path, System.IO.FileAttributes.Hidden | System.IO.FileAttributes.System);

                using (var writer = new BinaryWriter(fs))
                {
                    for (int i = 0; i < size; i++)
                    {
                        writer.Write((Byte)1);
                    }
                }
            }
        }

        /// <summary>
        /// Deletes the copy at the destination if it is present and ignores any error, so it can be
        /// called more than once.
        /// </summary>
        public void CleanUp()
        {
            try
            {
                if (File.Exists(_destinationTestFile))
                {
                    File.Delete(_destinationTestFile);
                }
            }
            catch (Exception)
            {
            }
        }
    }
}
