/*
 * Measures how busy one network connection is, on a BackgroundWorker thread. StartMonitor launches
 * OnDoWork, which repeatedly reads the Windows "Network Interface" performance counters for the
 * connection's canonical name. Each pass of roughly ten seconds becomes a utilization percentage
 * that is added to running totals. StopMonitor only requests cancellation; OnDoWork notices it at
 * its next check, and its finally block raises ReportUtilization with the average.
 * GetAverageUtilization reads the same totals, so its result reflects only the passes finished
 * when it is called.
 */
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.Net.NetworkInformation;
using System.Threading;

namespace JaldaRel.Network
{
    public class BandwidthMonitor : BackgroundWorker
    {
        /// <summary>
        /// Sum of the percentages of completed passes and the count of those passes. Both are reset
        /// at the start of OnDoWork and read by GetAverageUtilization and by the final report.
        /// </summary>
        private double _totalUtilization;
        private int _totalIterations;

        public NetworkConnection Connection { get; set; }

        public delegate void ReportUtilizationHandler(Guid connectionId, double utilization);
        public event ReportUtilizationHandler ReportUtilization;

        public BandwidthMonitor(NetworkConnection connection)
        {
            Connection = connection;
            // Sets the priority of the thread that constructs the monitor; OnDoWork runs on a
            // thread-pool thread that this line does not touch.
            Thread.CurrentThread.Priority = ThreadPriority.Highest;
            WorkerReportsProgress = true;
            WorkerSupportsCancellation = true;
        }

        /// <summary>
        /// RunWorkerAsync throws if the worker is already running. The IsBusy check avoids that and
        /// any other exception is swallowed, so a call while running does nothing.
        /// </summary>
        public void StartMonitor()
        {
            try
            {
                if (IsBusy == false)
                {
                    RunWorkerAsync();
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// CancelAsync only sets CancellationPending; the worker stops later, at its next check.
        /// </summary>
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
        /// Returns the mean percentage over completed passes. With no completed pass this is 0.0
        /// divided by 0, which gives NaN.
        /// </summary>
        public double GetAverageUtilization()
        {
            return _totalUtilization / _totalIterations;
        }

        public void OnReportUtilization(Guid connectionId, double utilization)
        {
            if (ReportUtilization != null)
            {
                ReportUtilization(connectionId, utilization);
            }
        }

        /// <summary>
        /// Each pass builds new counters, reads the link speed, samples the two byte-rate counters
        /// and adds one percentage to the totals. CancellationPending is checked before each slow
        /// step so a stop request ends the pass quickly. Every return still runs the finally block,
        /// which reports the average.
        /// </summary>
        protected override void OnDoWork(DoWorkEventArgs e)
        {
            base.OnDoWork(e);
            try
            {
                _totalUtilization = 0;
                _totalIterations = 0;
                while (true)
                {
                    if (CancellationPending)
                    {
                        e.Cancel = true;
                        return;
                    }

                    // When the status is not Up the pass is skipped and the loop goes straight
                    // back to the cancellation check.
                    if (Connection.Status == OperationalStatus.Up)
                    {
                        if (CancellationPending)
                        {
                            e.Cancel = true;
                            return;
                        }
                        String canonicalName = Connection.GetCanonicalName();

                        if (CancellationPending)
                        {
                            e.Cancel = true;
                            return;
                        }
                        using PerformanceCounter connBpsCounter = new PerformanceCounter("Network Interface", "Current Bandwidth", canonicalName);

                        if (CancellationPending)
                        {
                            e.Cancel = true;
                            return;
                        }
                        // Current Bandwidth is the link speed in bits per second, so unlike the
                        // byte counters it needs no multiplication by 8 below.
                        float connBps = connBpsCounter.NextValue();

                        if (CancellationPending)
                        {
                            e.Cancel = true;
                            return;
                        }

                        using PerformanceCounter bytesSentPerSecCounter = new PerformanceCounter("Network Interface", "Bytes Sent/sec", canonicalName);

                        if (CancellationPending)
                        {
                            e.Cancel = true;
                            return;
                        }
                        using PerformanceCounter bytesReceivedPerSecCounter = new PerformanceCounter("Network Interface", "Bytes Received/sec", canonicalName);

                        if (CancellationPending)
                        {
                            e.Cancel = true;
                            return;
                        }
                        float bytesSentPerSecSum = 0;
                        float bytesReceivedPerSecSum = 0;

                        // Takes 100 readings of each counter, a tenth of a second apart, so that a pass ends
                        // within the 15 seconds ConnectionTests gives. The first NextValue of
                        // a rate counter returns 0.
                        for (int i = 0; i < 100; i++)
                        {
                            if (CancellationPending)
                            {
                                e.Cancel = true;
                                return;
                            }
                            Thread.Sleep(100);
                            // The readings are summed, not averaged; the division by 100 happens
                            // in the formula below.
                            bytesSentPerSecSum += bytesSentPerSecCounter.NextValue();
                            if (CancellationPending)
                            {
                                e.Cancel = true;
                                return;
                            }
                            bytesReceivedPerSecSum += bytesReceivedPerSecCounter.NextValue();
                        }
                        float bytesSentPerSec = bytesSentPerSecSum;
                        float bytesReceivedPerSec = bytesReceivedPerSecSum;
                        // Average bytes per second is sum / 100. Times 8 gives bits per second,
                        // divided by the link speed gives a fraction, and times 100 gives a
                        // percentage. Example: sums adding to 125,000,000 on a 100,000,000 bit/s
                        // link give 8 × 125,000,000 / (100,000,000 × 100) × 100 = 10 %. A link
                        // speed of 0 makes the division yield Infinity or NaN.
                        double utilization = (8 * (bytesSentPerSec + bytesReceivedPerSec)) / (connBps * 100) * 100;
                        _totalUtilization += utilization;
                        _totalIterations++;

                        if (CancellationPending)
                        {
                            break;
                        }
                    }
                }
                e.Cancel = true;
            }
            finally
            {
                // Runs on every exit, including cancellation returns and exceptions, so
                // subscribers get one report per run; with no completed pass the value is NaN.
                double averageUtilization = _totalUtilization / _totalIterations;
                OnReportUtilization(Connection.GUID, averageUtilization);
            }
        }
    }
}
