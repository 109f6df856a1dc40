/*
 * Measures round-trip time and loss to one host, on a BackgroundWorker thread. OnDoWork sends a
 * 32-byte ICMP echo, waits 100 ms after each one, and repeats until cancelled. Each successful
 * round-trip time is added to a running total, and successes and failures are counted separately.
 * GetAveragePing and GetFailedPingRatio read those counters, and the finally block of OnDoWork
 * raises ReportPing with the average when the worker ends.
 */
using System;
using System.ComponentModel;
using System.Text;
using System.Threading;
using IPStatus = System.Net.NetworkInformation.IPStatus;
using Ping = System.Net.NetworkInformation.Ping;
using PingOptions = System.Net.NetworkInformation.PingOptions;
using PingReply = System.Net.NetworkInformation.PingReply;

namespace JaldaRel.Network
{
    public class PingMonitor : BackgroundWorker
    {
        private Byte[] _pingData;
        private Double _totalRtt;
        /// <summary>
        /// Counts successful replies only; failures, including timeouts and exceptions, go to
        /// _failedIterations.
        /// </summary>
        private Int32 _totalIterations;
        private Int32 _failedIterations;

        private String PingDestination { get; set; }

        public delegate void ReportPingHandler(double averageRtt);

        public event ReportPingHandler ReportPing;

        public PingMonitor(String pingDestination)
        {
            PingDestination = pingDestination;
            // Sets the priority of the constructing thread, not of the thread-pool thread that
            // runs OnDoWork.
            Thread.CurrentThread.Priority = ThreadPriority.Highest;
            WorkerReportsProgress = true;
            WorkerSupportsCancellation = true;
        }

        public void StartMonitor()
        {
            try
            {
                // A null or empty destination keeps the worker from starting, which leaves all
                // counters at 0.
                if (IsBusy == false && String.IsNullOrEmpty(PingDestination) == false)
                {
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
        /// Mean round-trip time in milliseconds over successful replies only; with none it is 0.0 /
        /// 0, which is NaN.
        /// </summary>
        public double GetAveragePing()
        {
            return _totalRtt / _totalIterations;
        }

        public double GetFailedPingRatio()
        {
            // Failures over all attempts. Example: 3 failed and 7 successful give 0.3; with no
            // attempts the result is NaN.
            return (double)_failedIterations / (_failedIterations + _totalIterations);
        }

        public void OnReportPing(double averageRtt)
        {
            if (ReportPing != null)
            {
                ReportPing(averageRtt);
            }
        }

        protected override void OnDoWork(DoWorkEventArgs e)
        {
            base.OnDoWork(e);
            // PreparePingData(32) gives exactly one 32-character block, which is 32 bytes.
            _pingData = PreparePingData(32);
            try
            {
                _totalRtt = 0;
                _totalIterations = 0;
                _failedIterations = 0;

                while (true)
                {
                    if (CancellationPending)
                    {
                        e.Cancel = true;
                        return;
                    }
                    if (String.IsNullOrEmpty(PingDestination))
                    {
                        break;
                    }
                    if (CancellationPending)
                    {
                        e.Cancel = true;
                        return;
                    }

                    PingReply reply = Ping(_pingData);

                    if (reply != null && reply.Status == IPStatus.Success)
                    {
                        _totalRtt += reply.RoundtripTime;
                        _totalIterations++;
                    }
                    else
                    {
                        _failedIterations++;
                    }

                    // Pause between echoes. A reply can itself take up to the 5,000 ms timeout, so
                    // the sending rate varies.
                    Thread.Sleep(100);
                }
                e.Cancel = true;
            }
            finally
            {
                // Runs on every exit, so subscribers get one report per run, even after
                // cancellation.
                double averageRtt = _totalRtt / _totalIterations;
                OnReportPing(averageRtt);
            }
        }

        private Byte[] PreparePingData(int size)
        {
            // Caps the size at 65,500 bytes and rounds down to a multiple of 32; sizes below 32
            // give an empty payload. Example: 100 gives 96 bytes.
            Int64 dataSize = size;
            if (dataSize > 65500)
                dataSize = 65500;
            StringBuilder dataString = new StringBuilder();
            for (int i = 0; i < dataSize / 32; i++)
            {
                dataString.Append("aaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaa");
            }
            return Encoding.ASCII.GetBytes(dataString.ToString());
        }

        public PingReply Ping(Byte[] data)
        {
            // Creates a new Ping per call, with TTL 64 and fragmentation allowed. Send blocks for
            // up to 5,000 ms, and any exception becomes null, which the caller counts as a
            // failure.
            var pingSender = new Ping();
            var options = new PingOptions(64, false);
            try
            {
                PingReply reply = pingSender.Send(PingDestination, 5000, data, options);
                return reply;
            }
            catch (Exception)
            {
                return null;
            }
        }
    }
}
