// Stands in for the ValraTia shadow-copy (VSS) service: a console program that hosts the service
// at net.pipe://localhost/shadowcopyservice/pipe until Enter is pressed.
//   ShadowCopyService.exe [SNAPSHOT FOLDER]   (default: shadowcopies in the temp folder)
using System;
using System.IO;
using System.ServiceModel;
using System.Threading;
using ValraTia.ShadowCopySvcLib.Contract;

namespace ShadowCopyService
{
    public static class Program
    {
        public static void Main(string[] args)
        {
            string folder = args.Length > 0 ? args[0] : Path.Combine(Path.GetTempPath(), "shadowcopies");
            ServiceHost host = new ServiceHost(new ShadowCopySvc(folder));
            host.AddServiceEndpoint(typeof(IShadowCopySvc), new NetNamedPipeBinding(NetNamedPipeSecurityMode.None), "net.pipe://localhost/shadowcopyservice/pipe");
            host.Open();
            Console.WriteLine("listening at net.pipe://localhost/shadowcopyservice/pipe, snapshots in {0}", folder);
            if (Console.ReadLine() == null)
            {
                // No input (started in the background): keep serving until stopped.
                Thread.Sleep(Timeout.Infinite);
            }
            host.Close();
        }
    }
}
