// Stands in for the SafePST monitoring server (SafePSTMonSvcLib): a console program that hosts the
// client service on this machine and reads commands for the connected client from its input.
//   MonitoringServer.exe PORT
using System;
using System.ServiceModel;
using System.Threading;

namespace MonitoringServer
{
    public static class Program
    {
        public static void Main(string[] args)
        {
            MonitoringService service = new MonitoringService(Console.Out);
            ServiceHost host = service.Open(int.Parse(args[0]));
            Console.WriteLine("commands: start PROFILE | status PROFILE... | logreport PROFILE... | data PROFILE... | logfile | settings PROFILE... | set PROFILE TYPE EVERY | activate [GUID] | deactivate | quit");
            string line;
            while ((line = Console.ReadLine()) != "quit")
            {
                if (line == null)
                {
                    // No more input (started in the background): keep serving until stopped.
                    Thread.Sleep(Timeout.Infinite);
                }
                service.Execute(line);
            }
            host.Close();
        }
    }
}
