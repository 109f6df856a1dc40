/*
 * Reads the machine's physical memory size through WMI, rounds it to a multiple of 256 MB and
 * caches it, and can shrink the current process's working set and report its size. FTSystemTimes
 * samples the Win32 GetSystemTimes counters and this process's total processor time on a one-shot
 * timer. From the change between samples it derives a system load percentage and this process's
 * share, and averages each over the last count samples in two parallel ring buffers.
 * FTSystemTimeMonitor wraps one static FTSystemTimes and turns its averages into a delay value.
 * Readings stay zero until StartMonitoring has run at least one sample. FTDebugHelper computes an
 * incremental mean.
 */
using System;
using System.Management;
using System.Diagnostics;
using System.Runtime.InteropServices;

using System.Runtime.InteropServices.ComTypes;
using System.Threading;
using System.Timers;

using FILETIME = System.Runtime.InteropServices.ComTypes.FILETIME;

namespace JaldaRel.Utils.SystemMonitor
{
    /// <summary>
    /// Функции для работы с памятью
    /// </summary>
    public static class FTSystemMemory
    {
        /// <summary>
        /// Объём памяти в МБ
        /// </summary>
        private static int totalMemoryInMB;

        /// <summary>
        /// 1,024,000 bytes, added to the minimum working set to form the maximum that
        /// FreePhysicalMemory sets.
        /// </summary>
        private const long minMemorySize = 1024 * 1000;

        /// <summary>
        /// Возвращает объём памяти в мегабайтах
        /// </summary>
        /// <remarks>Реализована неточная функция округления - 1536, 512, 8192, 1024, 2048, 2048, 4096</remarks>
        public static int TotalPhysicalMemory
        {
            get
            {
                // Zero means not yet computed. A machine reporting under 128 MB rounds to 0 at the
                // end of GetTotalPhysicalMemory, so in that case the query runs again on every
                // read.
                if (totalMemoryInMB == 0)
                {
                    totalMemoryInMB = GetTotalPhysicalMemory();
                }
                return totalMemoryInMB;
            }
        }

        /// <summary>
        /// Вычисление объёма памяти в мегабайтах
        /// </summary>
        /// <returns>объём памяти в мегабайтах (кратный 256МБ)</returns>
        private static int GetTotalPhysicalMemory()
        {
            if (totalMemoryInMB != 0)
            {
                return totalMemoryInMB;
            }

            // Win32_ComputerSystem.TotalPhysicalMemory is reported in bytes.
            using (ManagementObjectSearcher searcher = new ManagementObjectSearcher(new SelectQuery("SELECT TotalPhysicalMemory FROM Win32_ComputerSystem")))
            {
                // Any failure here is swallowed: a WMI error, or an int overflow in the
                // conversion. totalMemoryInMB then stays 0 and the 512 fallback below applies.
                try
                {
                    foreach (ManagementObject mObject in searcher.Get())
                    {
                        foreach (PropertyData item in mObject.Properties)
                        {
                            if (item.Name == "TotalPhysicalMemory")
                            {
                                // Bytes divided by 1024 twice gives MB, for example 8,589,934,592
                                // bytes becomes 8192.
                                totalMemoryInMB = Convert.ToInt32(Convert.ToInt64(item.Value) / 1024 / 1024);
                                break;
                            }
                        }
                        // Stops at the first management object that produced a nonzero size.
                        if (totalMemoryInMB != 0)
                        {
                            break;
                        }
                    }
                }
                catch
                {
                }
            }

            if (totalMemoryInMB == 0)
            {
                // не удалось получить данные о реальном объёме памяти
                totalMemoryInMB = 512;
            }

            // Rounds to the nearest multiple of 256. For example 8053 / 256 = 31.46 gives 7936,
            // and 1500 / 256 = 5.86 gives 1536. Math.Round rounds halves to even, so 640 / 256 =
            // 2.5 gives 512.
            totalMemoryInMB = (int)Math.Round(((double)totalMemoryInMB / 256), 0) * 256;

            return totalMemoryInMB;
        }


        /// <summary>
        /// Ограничивает рабочий набор процесса и возвращает его размер в килобайтах
        /// </summary>
        /// <returns>размер рабочего набора в килобайтах. В случае ошибки возвращает -1</returns>
        public static int FreePhysicalMemory()
        {
            Process proc = Process.GetCurrentProcess();

            try
            {
                // Setting MaxWorkingSet to the minimum plus about 1 MB makes the OS trim the
                // process's working set. Any exception is ignored, so the size is still reported.
                proc.MaxWorkingSet = new IntPtr(proc.MinWorkingSet.ToInt64() + minMemorySize);
            }
            catch (Exception)
            {
                // игнорируем ошибки при изменении шага выделения памяти
            }

            // Gives up the rest of this thread's time slice to other ready threads before the size
            // is read.
            Thread.Sleep(0);

            int retVal = -1;
            try
            {
                // WorkingSet64 is in bytes, and dividing by 1024 gives KB, for example 52,428,800
                // bytes becomes 51,200. If the read fails, -1 is returned.
                retVal = (int)(proc.WorkingSet64 / 1024);
            }
            catch
            {
            }
            proc = null;

            return retVal;
        }
    }

    /// <summary>
    /// Мониторинг системных времён
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    public class FTSystemTimes : System.ComponentModel.Component
    {
        #region Константы

        /// <summary>
        /// The three times are cumulative since boot, summed over all processors, in 100 ns units.
        /// Kernel time includes idle time, which GetCpuUsage relies on.
        /// </summary>
        [DllImport("kernel32.dll", SetLastError = true)]
        public static extern bool GetSystemTimes(out FILETIME IdleTime, out FILETIME KernelTime, out FILETIME UserTime);

        #endregion

        #region Переменные класса

        /// <summary>
        /// Volatile because it is written on the timer thread and read by callers on other threads.
        /// </summary>
        private volatile int cpuUsage;

        private volatile int cpuUsageByCurrentProcess;

        /// <summary>
        /// Число элементов в массиве aCpuUsage
        /// </summary>
        private int count;

        /// <summary>
        /// Индекс текущего свободного элемента в массиве [0;count - 1]
        /// </summary>
		int index;

        /// <summary>
        /// Массив загрузок процессора типа int
        /// </summary>
        private int[] aCpuUsage;

        /// <summary>
        /// Parallel ring buffer to aCpuUsage that holds the process's share, written at the same
        /// index.
        /// </summary>
        private int[] aCpuUsageByCurrentProcess;

        private System.ComponentModel.IContainer components;

        private System.Timers.Timer timer;

        #endregion

        #region Interop

        /// <summary>
        /// The previous cumulative counters start at zero, so the first sample measures the whole
        /// time since boot.
        /// </summary>
        private ulong lastIdleTime = 0;

        private ulong lastKernelTime = 0;

        private ulong lastUserTime = 0;

        /// <summary>
        /// TotalProcessorTime at the previous sample, starting at zero.
        /// </summary>
        private TimeSpan totalProcessTime;
        #endregion

        #region Events

        /// <summary>
        /// Raised on the timer thread after each sample has updated the averages.
        /// </summary>
        public event EventHandler<ElapsedEventArgs> Elapsed;

        #endregion
        #region Свойства класса

        /// <summary>
        /// Загрузка ЦП
        /// </summary>
        public int CpuUsage
        {
            get
            {
                return cpuUsage;
            }
        }

        /// <summary>
        /// Текущего процесса
        /// </summary>
        public int CpuUsageByCurrentProcess
        {
            get
            {
                return cpuUsageByCurrentProcess;
            }
        }

        /// <summary>
        /// Неиспользуемые ресурсы системы
        /// </summary>
        public int SystemIdle
        {
            get
            {
                // Derived from the averaged load, for example a usage of 37 gives 63.
                return 100 - cpuUsage;
            }
        }

        #endregion

        #region Конструкторы

        /// <summary>
        /// count is the number of samples averaged. It must be at least 1, because the averages
        /// divide by it.
        /// </summary>
        public FTSystemTimes(int count)
        {
            InitializeComponent();

            InitializeArrays(count);
        }

        /// <summary>
        /// The designer constructor uses a single slot, so its readings are the latest sample
        /// without averaging.
        /// </summary>
        public FTSystemTimes(System.ComponentModel.IContainer container)
        {
            ///
            /// Required for Windows.Forms Class Composition Designer support
            ///
            container.Add(this);
            InitializeComponent();

            InitializeArrays(1);
        }

        private void InitializeArrays(int _count)
        {
            index = 0;
            count = _count;
            aCpuUsage = new int[_count];
            aCpuUsageByCurrentProcess = new int[_count];
        }

        #endregion

        #region Методы класса

        [System.Diagnostics.DebuggerStepThrough]
        private void Timer_Elapsed(object sender, System.Timers.ElapsedEventArgs e)
        {
            // The timer has AutoReset off. Stopping it here and restarting it after the work
            // counts the next interval from the end of this sample, so samples never overlap.
            timer.Stop();

            GetCpuUsage();

            // The handler runs before the restart, so a slow handler pushes back the next sample.
            if (Elapsed != null)
            {
                Elapsed(this, e);
            }

            timer.Start();
        }

        /// <summary>
        /// The interval is in milliseconds and must be positive for System.Timers.Timer. Restarting
        /// resets the countdown.
        /// </summary>
        public void StartMonitoring(long interval)
        {
            timer.Stop();
            timer.Interval = interval;
            timer.Start();
        }

        public void StopMonitoring()
        {
            timer.Stop();
        }

        [System.Diagnostics.DebuggerStepThrough]
        private ulong FileTimeToTics(FILETIME fileTime)
        {
            // Each half is cast to uint first so that a negative low part is not sign-extended.
            // For example, high 1 with low -1 gives 0x1FFFFFFFF.
            return ((ulong)(uint)fileTime.dwHighDateTime << 32) + (ulong)(uint)fileTime.dwLowDateTime;
        }

        [System.Diagnostics.DebuggerStepThrough]
        private void GetCpuUsage()
        {
            FILETIME idleTimeStruct;
            FILETIME kernelTimeStruct;
            FILETIME userTimeStruct;
            // If the call fails, no state changes and the previous averages stay in place.
            if (GetSystemTimes(out idleTimeStruct, out kernelTimeStruct, out userTimeStruct))
            {
                ulong idleTime = this.FileTimeToTics(idleTimeStruct);
                ulong kernelTime = this.FileTimeToTics(kernelTimeStruct);
                ulong userTime = this.FileTimeToTics(userTimeStruct);

                // вычисляем суммарное процессорное время текущего процесса
                Process currentProcess = Process.GetCurrentProcess();
                // Refresh drops cached process data so that TotalProcessorTime is current.
                currentProcess.Refresh();

                TimeSpan currentTotalProcessorTime = currentProcess.TotalProcessorTime;

                // These deltas cover the time since the previous sample. Together with the stores
                // below, they make every value relative to the last call.
                ulong currentIdleTic = idleTime - lastIdleTime;

                ulong currentUserTic = userTime - lastUserTime;

                ulong currentKernelTic = kernelTime - lastKernelTime;

                TimeSpan currentProcessorTimeByCurrentProcess = currentTotalProcessorTime - totalProcessTime;

                lastIdleTime = idleTime;

                lastUserTime = userTime;

                lastKernelTime = kernelTime;

                totalProcessTime = currentTotalProcessorTime;

                // вычисляем общую загрузку процессора
                ulong systemTotal = currentKernelTic + currentUserTic;

                // If no time has passed, nothing is stored, which avoids a division by zero.
                if (systemTotal > 0)
                {
                    // Вычисляем общую загрузку процессора
                    int cpuUsageMoment = (int)(((systemTotal - currentIdleTic) * 100) / systemTotal);

                    // Busy time is total minus idle, because kernel time includes idle. For
                    // example kernel 600, user 400 and idle 500 give (1000 - 500) * 100 / 1000 =
                    // 50. The clamps keep the value within 0..100 after the unsigned arithmetic
                    // and the int cast.
                    if (cpuUsageMoment < 0)
                    {
                        cpuUsageMoment = 0;
                    }

                    if (cpuUsageMoment > 100)
                    {
                        cpuUsageMoment = 100;
                    }

                    // вычисляем текущую загрузку процессорным временем текущего процесса от системы
                    int cpuUsageMomentByCurrentProcess = (int)(((uint)currentProcessorTimeByCurrentProcess.Ticks * 100) / systemTotal);

                    // соохраняем вычисленное в массив aCpuUsage
                    int idx = index;
                    // idx takes the current slot, and index advances and wraps. With count 3 the
                    // slots fill 0, 1, 2, 0 and so on. The process share is computed above in
                    // TimeSpan ticks, which use the same 100 ns unit, so 250 of 1000 ticks gives
                    // 25.
                    ++index;
                    if (index >= count)
                    {
                        index = 0;
                    }

                    // Guards against index being out of range when the slot is written.
                    if (idx >= count)
                    {
                        idx = 0;
                    }

                    aCpuUsage[idx] = cpuUsageMoment;
                    aCpuUsageByCurrentProcess[idx] = cpuUsageMomentByCurrentProcess;

                    // вычисляем среднее значение все массивов
                    int cpuUsageAvg = 0;
                    int cpuUsageByCurrentProcessAvg = 0;
                    // Every slot is averaged, including ones not yet filled, which still hold
                    // zero. So with count 3, a first sample of 60 yields 20.
                    for (int i = 0; i < count; ++i)
                    {
                        cpuUsageAvg += aCpuUsage[i];
                        cpuUsageByCurrentProcessAvg += aCpuUsageByCurrentProcess[i];
                    }

                    // Integer division truncates, for example a sum of 200 over 3 slots gives 66.
                    cpuUsage = cpuUsageAvg / count;
                    cpuUsageByCurrentProcess = cpuUsageByCurrentProcessAvg / count;

                }
            }
        }

        #endregion
        #region Disposing

        /// <summary>
        /// Disposes the components container when the call comes from Dispose() rather than from
        /// the finalizer.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }

        #endregion

        #region Component Designer generated code
        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.timer = new System.Timers.Timer();
            ((System.ComponentModel.ISupportInitialize)(this.timer)).BeginInit();
            // 
            // timer
            // 
            this.timer.AutoReset = false;
            this.timer.Elapsed += new System.Timers.ElapsedEventHandler(this.Timer_Elapsed);
            ((System.ComponentModel.ISupportInitialize)(this.timer)).EndInit();

        }
        #endregion
    }

    /// <summary>
    /// Process-wide facade over one FTSystemTimes instance created in the static constructor.
    /// </summary>
    public static class FTSystemTimeMonitor
    {
        /// <summary>
        /// Положение ползунка
        /// </summary>
        static int cpuThreshold;

        /// <summary>
        /// Время задержки в миллисекундах
        /// </summary>
        static int delayFactor;

        /// <summary>
        /// Количество статистических данных
        /// </summary>
        static int avgCount;

        /// <summary>
        /// Монитор
        /// </summary>
        static readonly FTSystemTimes monitor;

        /// <summary>
        /// Флаг минимизации загрузки процессора
        /// </summary>
        static volatile bool minimizeCpuUsage;

        /// <summary>
        /// The defaults are a 30 % threshold, a factor of 1 and a monitor that averages three
        /// samples.
        /// </summary>
        static FTSystemTimeMonitor()
        {
            cpuThreshold = 30;
            delayFactor = 1;
            avgCount = 3;
            monitor = new FTSystemTimes(avgCount);
        }

        /// <summary>
        /// Write-only. When true, Delay skips the check on this process's share being under half.
        /// </summary>
        public static bool MinimizeCpuUsage
        {
            set
            {
                minimizeCpuUsage = value;
            }
        }

        /// <summary>
        /// Положение ползунка
        /// </summary>
        public static int CpuThreshold
        {
            get
            {
                return cpuThreshold;
            }
            set
            {
                cpuThreshold = value;
            }
        }

        public static int DelayFactor
        {
            get
            {
                return delayFactor;
            }
            set
            {
                delayFactor = value;
            }
        }

        public static int AvgCount
        {
            get
            {
                return avgCount;
            }
            set
            {
                avgCount = value;
            }
        }


        /// <summary>
        /// Загрузка процессора
        /// </summary>
        public static int CpuUsage
        {
            get
            {
                return monitor.CpuUsage;
            }
        }

        /// <summary>
        /// Загрузка ЦП процессом
        /// </summary>
        public static int CpuUsageByCurrentProcess
        {
            get
            {
                return monitor.CpuUsageByCurrentProcess;
            }
        }

        public static int SystemIdle
        {
            get
            {
                return monitor.SystemIdle;
            }
        }

                /// <summary>
        /// Время задержки в миллисекундах
        /// </summary>
        public static int Delay
        {
            // The delay is 0 when total load is under cpuThreshold. Otherwise share = process% *
            // 100 / total%. Without minimization a share under 50 gives 0, and otherwise share ×
            // delayFactor is returned. For example, load 80 with process 60 gives 75, and with
            // process 30 gives 37, which becomes 0 unless MinimizeCpuUsage is set.
            get
            {
                // общая загрузка процессора в процентах
                int cpuUsage = monitor.CpuUsage;

                if (cpuUsage < cpuThreshold)
                {
                    return 0;
                }

                // процессорным временем данного процесса
                int cpuUsageByCurrentProcess = monitor.CpuUsageByCurrentProcess;

                int delay = 0;
                // cpuUsage can only be 0 here when cpuThreshold is 0 or less, and in that case the
                // delay stays 0.
                if (cpuUsage != 0)
                {
                    if (minimizeCpuUsage == false && ((cpuUsageByCurrentProcess * 100) / cpuUsage) < 50)
                    {
                        return 0;
                    }

                    delay = ((cpuUsageByCurrentProcess * 100) / cpuUsage);

                    delay *= delayFactor;
                }

                return delay;
            }
        }

        /// <summary>
        /// The interval is in milliseconds and is passed to the shared monitor's timer.
        /// </summary>
        public static void StartMonitoring(long interval)
        {
            monitor.StartMonitoring(interval);
        }

        public static void StopMonitoring()
        {
            monitor.StopMonitoring();
        }
    }

    public static class FTDebugHelper
    {
        [DebuggerStepThrough]
        public static double GetAvg(double previousAvg, double nextValue, long count)
        {
            if (count <= 0)
            {
                return 0;
            }

            double iCount = count;

            // Incremental mean ((n - 1) * prev + x) / n. For example prev 10, x 16 and count 3
            // give (20 + 16) / 3 = 12. A count of zero or less returns 0.
            double avg = (((iCount - 1) * previousAvg) + nextValue) / iCount;

            return avg;
        }
    }
}
