/*
 * Tests clsInactiveProcessMonitor against real processes. Each test starts copies of /bin/sleep
 * under a fresh random name and builds a monitor through NewMonitor. It then pumps this thread's
 * Forms message loop with PumpUntil so the monitor's checks run, and counts ProcessNotActive
 * events in a local variable. The tests show that the event waits while a file in OpenedFilesDir
 * is held open, that it still comes when that folder is missing, that it never comes for a process
 * that is not running, and that settings cannot be changed once the monitor has started. Tests
 * that start processes kill them in finally blocks.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;
using clsCloseInactiveProcs;
using Xunit;

public class InactiveProcessMonitorTests
{
    // Runs the Forms message loop of this thread, which drives the monitor's timer.
    static bool PumpUntil(Func<bool> done, int milliseconds)
    {
        Stopwatch sw = Stopwatch.StartNew();
        // Checks done() before each pump and once more on return, so a condition met during the
        // last pump still counts. The 10 ms sleep keeps the loop from spinning. When done never
        // holds, the loop waits the full time, which is how the negative tests show that no event
        // came.
        while (!done() && sw.ElapsedMilliseconds < milliseconds)
        {
            Application.DoEvents();
            Thread.Sleep(10);
        }
        return done();
    }

    // A copy of sleep under a name of the test's own, so that only processes the test started
    // can match it.
    static string UniqueName()
    {
        // The name is ddt plus the first eight lower-case hex digits of a GUID, eleven characters
        // in all.
        return "ddt" + Guid.NewGuid().ToString("N").Substring(0, 8);
    }

    static Process StartCopy(string name)
    {
        string path = Path.Combine(Path.GetTempPath(), name);
        // The copy is made once per name and then reused, and since it needs cp these tests run
        // only on a Unix system. The process sleeps 60 seconds, so one that is not killed still
        // ends by itself.
        if (!File.Exists(path))
            Process.Start("cp", "/bin/sleep " + path).WaitForExit();
        return Process.Start(path, "60");
    }

    static clsInactiveProcessMonitor NewMonitor(string watched, int limit)
    {
        clsInactiveProcessMonitor monitor = new clsInactiveProcessMonitor();
        monitor.MonitoringProcsName = watched;
        // Checks every 50 ms, so the limits these tests use, from 100 to 1000 ms, each span
        // several checks.
        monitor.CheckingIntervalValue = 50;
        monitor.MaxInactiveIntervalValue = limit;
        monitor.IsCheckOpenedFiles = false;
        return monitor;
    }

    [Fact]
    public void WatchedProcessNotInFront_RaisesEvent_HeldBackWhileAFileIsOpen()
    {
        string name = UniqueName();
        Process watched = StartCopy(name);
        string dir = Path.Combine(Path.GetTempPath(), name + "_files");
        Directory.CreateDirectory(dir);
        // FileShare.None keeps document.txt held open exclusively until the try block closes it.
        FileStream held = new FileStream(Path.Combine(dir, "document.txt"), FileMode.Create, FileAccess.ReadWrite, FileShare.None);
        clsInactiveProcessMonitor monitor = NewMonitor(name, 300);
        monitor.IsCheckOpenedFiles = true;
        monitor.OpenedFilesDir = dir;
        int raised = 0;
        monitor.ProcessNotActive += delegate { raised++; };
        try
        {
            monitor.start();
            // With the file held and a 300 ms limit, a full second passes without the event.
            // Closing the file must then let the event come within two seconds.
            PumpUntil(() => raised > 0, 1000);
            Assert.Equal(0, raised);
            held.Close();
            Assert.True(PumpUntil(() => raised > 0, 2000));
        }
        finally
        {
            monitor.stop();
            // Closing again here covers an assertion that fails before the file was closed; a
            // second Close on a FileStream does nothing.
            held.Close();
            watched.Kill();
        }
    }

    [Fact]
    public void OpenedFilesFolderMissing_RaisesEventAndGoesOnMonitoring()
    {
        string name = UniqueName();
        Process watched = StartCopy(name);
        clsInactiveProcessMonitor monitor = NewMonitor(name, 100);
        monitor.IsCheckOpenedFiles = true;
        monitor.OpenedFilesDir = Path.Combine(Path.GetTempPath(), name + "_missing");
        int raised = 0;
        monitor.ProcessNotActive += delegate { raised++; };
        try
        {
            monitor.start();
            // More than one event shows that, with the folder absent, the monitor keeps checking
            // after raising the event instead of stopping or throwing.
            Assert.True(PumpUntil(() => raised > 1, 2000));
        }
        finally
        {
            monitor.stop();
            watched.Kill();
        }
    }

    [Fact]
    public void WatchedProcessNotRunning_NeverRaisesEvent()
    {
        clsInactiveProcessMonitor monitor = NewMonitor(UniqueName(), 100);
        int raised = 0;
        monitor.ProcessNotActive += delegate { raised++; };
        monitor.start();
        // Pumps the full 800 ms, eight times the 100 ms limit, and expects no event.
        PumpUntil(() => raised > 0, 800);
        monitor.stop();
        Assert.Equal(0, raised);
    }

    [Fact]
    public void WatchedWindowInFrontWithoutInput_RaisesEvent()
    {
        // A held file would hold the event back if the monitor took the process for one not in
        // front, so the event shows that the focused window was seen.
        string dir = Path.Combine(Path.GetTempPath(), UniqueName());
        Directory.CreateDirectory(dir);
        using (FileStream held = new FileStream(Path.Combine(dir, "document.txt"), FileMode.Create, FileAccess.ReadWrite, FileShare.None))
        using (Form form = new Form())
        {
            // Xvfb's focus follows the pointer, which rests inside a window that fills the screen.
            form.StartPosition = FormStartPosition.Manual;
            form.Bounds = Screen.PrimaryScreen.Bounds;
            form.Show();
            Application.DoEvents();
            // The monitor watches this test process itself, whose window was just shown.
            clsInactiveProcessMonitor monitor = NewMonitor(Process.GetCurrentProcess().ProcessName, 200);
            monitor.IsCheckOpenedFiles = true;
            monitor.OpenedFilesDir = dir;
            int raised = 0;
            monitor.ProcessNotActive += delegate { raised++; };
            monitor.start();
            bool ok = PumpUntil(() => raised > 0, 2000);
            monitor.stop();
            Assert.True(ok);
        }
    }

    [Fact]
    public void CloseMonitoringProcess_EndsEveryListedProcessOnly()
    {
        string closed = UniqueName(), kept = UniqueName();
        Process first = StartCopy(closed), second = StartCopy(closed), other = StartCopy(kept);
        clsInactiveProcessMonitor monitor = new clsInactiveProcessMonitor();
        // The name is given in upper case while the processes run under the lower-case name, so
        // closing must match names without regard to case.
        monitor.ProcessNames4Closing.Add(closed.ToUpper());
        try
        {
            monitor.CloseMonitoringProcess();
            Assert.True(first.WaitForExit(2000));
            Assert.True(second.WaitForExit(2000));
            // The process under the other name must still be running.
            Assert.False(other.HasExited);
        }
        finally
        {
            // Kills whichever processes the close left, so a failed assertion leaves none running.
            foreach (Process p in new[] { first, second, other })
                if (!p.HasExited)
                    p.Kill();
        }
    }

    [Fact]
    public void SettingsAfterStart_ThrowOnChange_NotOnSameValue()
    {
        clsInactiveProcessMonitor monitor = NewMonitor(UniqueName(), 1000);
        monitor.OpenedFilesDir = "/tmp";
        monitor.start();
        try
        {
            // These repeat the values set before start (interval 50, limit 1000, no file check,
            // /tmp) and must not throw. Each different value below must throw COMException.
            monitor.CheckingIntervalValue = 50;
            monitor.MaxInactiveIntervalValue = 1000;
            monitor.IsCheckOpenedFiles = false;
            monitor.OpenedFilesDir = "/tmp";
            Assert.Throws<COMException>(() => monitor.CheckingIntervalValue = 60);
            Assert.Throws<COMException>(() => monitor.MaxInactiveIntervalValue = 2000);
            Assert.Throws<COMException>(() => monitor.IsCheckOpenedFiles = true);
            Assert.Throws<COMException>(() => monitor.OpenedFilesDir = "/var/tmp");
        }
        finally
        {
            monitor.stop();
        }
    }
}
