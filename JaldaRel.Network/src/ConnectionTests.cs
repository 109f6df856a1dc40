/*
 * Runs pass/fail checks on a connection. TestPingAndUtilization runs a BandwidthMonitor and a
 * PingMonitor side by side for 15 seconds and compares their averages with the limits given to the
 * constructor. TestTransferSpeed copies a test file with SpeedTester and projects how long an
 * update of a given size would take. Each test stores its measured values in the public properties
 * for the caller to read afterwards.
 */
using System;
using System.Net.NetworkInformation;
using System.Threading;

namespace JaldaRel.Network
{
    public class ConnectionTests
    {
        private readonly int _maxPing;
        private readonly int _maxUtilization;
        
        public ConnectionTests(int maxPing, int maxUtilization)
        {
            _maxPing = maxPing;
            _maxUtilization = maxUtilization;
        }

        public double averageUtilization { get; set; }
        public double averagePing { get; set; }
        public double failedPingRatio { get; set; }
        public double bytesPerSecond { get; set; }
        public TimeSpan timeToBackup { get; set; }
        public TimeSpan timeLimit { get; set; }


        public bool TestPingAndUtilization(NetworkConnection connection, string hostnameOraddress)
        {
            var bandwidthMonitor = new BandwidthMonitor(connection);
            var pingMonitor = new PingMonitor(hostnameOraddress);
            bandwidthMonitor.StartMonitor();
            pingMonitor.StartMonitor();
            // Both workers run on their own threads during this sleep. Because CancelAsync only
            // requests a stop, the getters below read whatever totals have accumulated by the time
            // StopMonitor returns.
            Thread.Sleep(15000);
            bandwidthMonitor.StopMonitor();
            pingMonitor.StopMonitor();
            averageUtilization = bandwidthMonitor.GetAverageUtilization();
            averagePing = pingMonitor.GetAveragePing();
            failedPingRatio = pingMonitor.GetFailedPingRatio();

            // Math.Round uses banker's rounding, so an average of 20.5 rounds to 20 and 21.5
            // rounds to 22. A NaN average compares false and does not fail the test on its own; a
            // failure ratio of one half or more does.
            if (Math.Round(averageUtilization, 0) > _maxUtilization ||
                Math.Round(averagePing, 0) > _maxPing ||
                failedPingRatio >= 0.5)
            {
                return false;
            }

            return true;
        }

        public bool TestTransferSpeed(String destinationPath, Int64 updateSize, Int32 minutesLimit)
        {
            SpeedTester speed = new SpeedTester(destinationPath);

            Int64 testFileSize = speed.GetTestFileSize();
            speed.StartMonitor();
            Double currentCopyingTime = speed.GetElapsedTime().TotalSeconds;
            // StartMonitor sets Busy before the worker starts, so the loop cannot end before the
            // copy begins. It polls once a second and gives the copy up to about 30 seconds.
            while (currentCopyingTime < 30 && speed.Busy)
            {
                Thread.Sleep(1000);
                currentCopyingTime = speed.GetElapsedTime().TotalSeconds;
            }
            if (speed.Busy)
            {
                speed.CancelAsync();
                return false;
            }
            // Deletes the copied file. The elapsed time is fixed once the copy has finished, so
            // reading it afterwards gives the same value.
            speed.CleanUp();
            TimeSpan copyDuration = speed.GetElapsedTime();
            // A failed copy leaves no elapsed time and so no rate; the destination does not pass.
            if (copyDuration.Ticks == 0)
            {
                return false;
            }
            bytesPerSecond = testFileSize / copyDuration.TotalSeconds;

            // Example: a 5,242,880-byte file copied in 2 s gives 2,621,440 B/s. An update of
            // 1,048,576,000 bytes then takes 400 s, scaled to 4,000 s, which fails a 60-minute
            // (3,600 s) limit.
            Int64 secondsToBackup = (Int64) Math.Round(updateSize/(bytesPerSecond), 0);
            timeToBackup = TimeSpan.FromSeconds(secondsToBackup*10);

            timeLimit = TimeSpan.FromMinutes(minutesLimit);

            return (timeToBackup < timeLimit);
        }
    }
}
