using System;
using System.Windows.Forms;
using clsCloseInactiveProcs;

namespace InactiveProcessWatcher
{
    /// <summary>
    /// Does the part of the program that uses the monitor: watches one process and, when it has
    /// been inactive too long, closes the listed processes.
    /// Arguments: process-to-watch processes-to-close(comma-separated) check-interval-ms
    /// max-inactive-ms [opened-files-folder]
    /// </summary>
    static class Program
    {
        static void Main(string[] args)
        {
            clsInactiveProcessMonitor monitor = new clsInactiveProcessMonitor();
            monitor.MonitoringProcsName = args[0];
            monitor.ProcessNames4Closing.AddRange(args[1].Split(','));
            monitor.CheckingIntervalValue = int.Parse(args[2]);
            monitor.MaxInactiveIntervalValue = int.Parse(args[3]);
            monitor.IsCheckOpenedFiles = args.Length > 4;
            if (args.Length > 4)
                monitor.OpenedFilesDir = args[4];
            monitor.ProcessNotActive += delegate
            {
                Console.WriteLine(DateTime.Now.ToString("HH:mm:ss") + " " + args[0] + " is not active: closing " + args[1]);
                monitor.CloseMonitoringProcess();
            };
            monitor.start();
            Application.Run();
        }
    }
}
