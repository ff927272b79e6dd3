/*
 * Raises ProcessNotActive when one named process has been left alone too long, and ends a list of
 * processes on request. A foreground-window hook calls TestForegroundWindow on each focus change.
 * That call records whether the monitored process owns the foreground window and stamps the time
 * it gained or lost focus. A WinForms timer runs the tick handler every CheckingIntervalValue ms:
 * with focus it compares system idle time to MaxInactiveIntervalValue, without focus it measures
 * time since the stamp, optionally first probing OpenedFilesDir for a locked file. Settings must
 * be made before start(), which creates the timer; stop() drops it, after which they can change
 * again.
 */
using System;
using System.ComponentModel;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace clsCloseInactiveProcs
{
    public class clsInactiveProcessMonitor
    {
        [DllImport("user32.dll", CharSet = CharSet.Auto, ExactSpelling = true)]
        public static extern IntPtr GetForegroundWindow();

        [DllImport("user32.dll")]
        private static extern IntPtr SetWinEventHook(uint eventMin, uint eventMax, IntPtr hmodWinEventProc, WinEventDelegate lpfnWinEventProc, uint idProcess, uint idThread, uint dwFlags);

        [DllImport("user32.dll")]
        private static extern bool UnhookWinEvent(IntPtr hWinEventHook);

        // Constants from winuser.h
        private const uint EVENT_SYSTEM_FOREGROUND = 3;
        /// <summary>
        /// Out-of-context callbacks are delivered through the message queue of the thread that set
        /// the hook, so that thread must pump messages, as the WinForms timer also needs.
        /// </summary>
        private const uint WINEVENT_OUTOFCONTEXT = 0;

        [DllImport("user32.dll", SetLastError = true)]
        static extern uint GetWindowThreadProcessId(IntPtr hWnd, out uint lpdwProcessId);

        [StructLayout(LayoutKind.Sequential)]
        struct LASTINPUTINFO
        {
            public uint cbSize;
            public uint dwTime;
        }

        [DllImport("User32.dll", SetLastError = true)]
        static extern bool GetLastInputInfo(ref LASTINPUTINFO plii);
        /// <summary>
        /// Static, so every instance shares this one buffer; the constructor fills in cbSize.
        /// </summary>
        static LASTINPUTINFO lastInputInfo = new LASTINPUTINFO();
        /// Find out the last time user input
        private static uint GetLastInputTime()
        {
            // dwTime is the Environment.TickCount value, in milliseconds since boot, of the last
            // keyboard or mouse input in the session.
            if (!GetLastInputInfo(ref lastInputInfo))
                throw new Win32Exception(Marshal.GetLastWin32Error());
            return lastInputInfo.dwTime;
        }

        public clsInactiveProcessMonitor()
        {
            // GetLastInputInfo fails unless cbSize holds the struct size (8 bytes) before the
            // call.
            lastInputInfo.cbSize = (uint)Marshal.SizeOf(lastInputInfo);
        }

        private Timer _CheckIntervalTimer;

        /// <summary>
        /// Milliseconds; 300000 is five minutes.
        /// </summary>
        int _CheckingIntervalValue = 300000;

        public int CheckingIntervalValue
        {
            get { return _CheckingIntervalValue; }
            set
            {
                // Assigning the current value is always allowed; only a real change throws once
                // start() has made the timer.
                if (_CheckingIntervalValue != value)
                {
                    if(_CheckIntervalTimer != null)
                        throw new COMException("Timer allready started, interval change not allow.");
                    _CheckingIntervalValue = value;
                }
            }
        }

        int _MaxInactiveIntervalValue = 300000;

        public int MaxInactiveIntervalValue
        {
            get { return _MaxInactiveIntervalValue; }
            set
            {
                if (_MaxInactiveIntervalValue != value)
                {
                    if (_CheckIntervalTimer != null)
                        throw new COMException("Timer allready started, interval change not allow.");
                    _MaxInactiveIntervalValue = value;
                    // Kept in step with the millisecond value; start() also recomputes it.
                    tsMaxNotActiveInterval = TimeSpan.FromMilliseconds(_MaxInactiveIntervalValue);
                }
            }
        }

        /// <summary>
        /// Compared case-insensitively with Process.ProcessName, which has no file extension; the
        /// list itself stays editable after start().
        /// </summary>
        List<string> _ProcessNames4Closing = new List<string>();

        public List<string> ProcessNames4Closing
        {
            get { return _ProcessNames4Closing; }
        }

        bool _IsCheckOpenedFiles = true;

        public bool IsCheckOpenedFiles
        {
            get { return _IsCheckOpenedFiles; }
            set
            {
                if (_IsCheckOpenedFiles != value)
                {
                    if(_CheckIntervalTimer != null)
                        throw new COMException("Timer allready started, parameter change not allow.");
                    _IsCheckOpenedFiles = value;
                }
            }
        }

        /// <summary>
        /// If file checking is on and this is empty or missing, DirectoryInfo or GetFiles throws
        /// and the catch below counts it as no file in use.
        /// </summary>
        string _OpenedFilesDir = "";

        public string OpenedFilesDir
        {
            get { return _OpenedFilesDir; }
            set
            {
                if (_OpenedFilesDir != value)
                {
                    if (_CheckIntervalTimer != null)
                        throw new COMException("Timer allready started, parameter change not allow.");
                    _OpenedFilesDir = value;
                }
            }
        }

        private void _CheckIntervalTimer_Tick(object sender, EventArgs e)
        {
            bool success = false;
            bool fileOpened = false;
            // Stopped while processes and files are scanned so ticks cannot pile up; restarted at
            // the end only if stop() has not cleared the timer meanwhile.
            _CheckIntervalTimer.Stop();

            if (_IsActiveMonitoringProcessWindow)
            {
                // Both values are 32-bit tick counts, so the int subtraction stays right across
                // wraparound. Example: last input at 1,000,000, now 1,400,000, so n = 400,000 >
                // 300,000 and the event fires, again on each tick while the user stays idle.
                int n = Environment.TickCount - (int)GetLastInputTime();
                if (n > _MaxInactiveIntervalValue)
                    RaiseInactiveEvent();
            }
            else
            {
                // The process does not have focus here; first check whether it is running at all,
                // by upper-cased name.
                bool find = false;
                foreach (Process p in Process.GetProcesses())
                    if (p.ProcessName.ToUpper() == _MonitoringProcsName)
                    {
                        find = true;
                        break;
                    }
                // Taken before the reset below, so a tick that finds the process absent still
                // measures the old stamp but cannot fire.
                TimeSpan ts = DateTime.Now - _LastActiveMonitoringProcess;
                // While the process is not running the stamp keeps moving, so the countdown starts
                // once it runs.
                if (!find)
                    _LastActiveMonitoringProcess = DateTime.Now;
                // Example: limit 300000 ms, focus left the process six minutes ago and it still
                // runs, so ts exceeds the limit and the file check and event follow.
                if (find && ts.CompareTo(tsMaxNotActiveInterval) > 0)
                {
                    if (_IsCheckOpenedFiles)
                    {
                        try
                        {
                            DirectoryInfo dirInfo = new DirectoryInfo(_OpenedFilesDir);
                            FileStream fs = null;
                            foreach (FileInfo fi in dirInfo.GetFiles())
                            {
                                try
                                {
                                    // FileMode.Open asks for read-write access, which a read-only
                                    // file would refuse, so such files are skipped rather than
                                    // taken as in use.
                                    if ((fi.Attributes & FileAttributes.ReadOnly) == FileAttributes.ReadOnly)
                                        continue;
                                    // Any failure to open, whether a sharing conflict or denied
                                    // access, is taken as a file held open by another program and
                                    // ends the scan.
                                    fs = new FileStream(fi.FullName, FileMode.Open);
                                }
                                catch
                                {
                                    fileOpened = true;
                                    break;
                                }
                                finally
                                {
                                    // Closes each probe handle at once so the scan itself leaves
                                    // no file locked.
                                    if (!fileOpened && fs != null)
                                    {
                                        fs.Close();
                                        fs = null;
                                    }
                                }
                            }

                        }
                        catch (Exception)
                        {
                            // A folder that is not named, is missing or cannot be read counts as
                            // holding no file in use: an exception here would leave the timer
                            // stopped and end the monitoring.
                        }
                    }
                    // A file in use suppresses the event, but success is still set, so the stamp
                    // is reset and the next try waits a full inactive interval.
                    if (!fileOpened)
                        RaiseInactiveEvent();
                    // Resetting the stamp after firing keeps the event from repeating on every
                    // tick; the next one needs another full interval.
                    success = true;
                }
            }
            if (_CheckIntervalTimer != null)
            {
                if (success)
                    _LastActiveMonitoringProcess = DateTime.Now;
                _CheckIntervalTimer.Start();
            }
        }

        /// Event delegate for WinEventProc user callback
        private delegate void WinEventDelegate(IntPtr hWinEventHook, uint eventType,
            IntPtr hwnd, int idObject, int idChild, uint dwEventThread, uint dwmsEventTime);

        /// <summary>
        /// Stored upper-cased and null until set; a null name never matches in the tick handler.
        /// </summary>
        string _MonitoringProcsName;

        public string MonitoringProcsName
        {
            get { return _MonitoringProcsName; }
            set { if (_MonitoringProcsName != value) _MonitoringProcsName = value.ToUpper(); }
        }

        /// <summary>
        /// Pauses the timer, ends every running process whose name matches any entry in the list,
        /// then restarts it.
        /// </summary>
        public void CloseMonitoringProcess()
        {
            if (_CheckIntervalTimer != null)
            {
                _CheckIntervalTimer.Stop();
            }
            try
            {
                foreach (Process p in Process.GetProcesses())
                {
                    foreach (string pname in _ProcessNames4Closing)
                        if (pname.ToUpper() == p.ProcessName.ToUpper())
                        {
                            // A process that cannot be ended throws; the loop stops there and the
                            // exception reaches the caller after the finally block.
                            p.Kill();
                        }
                }
            }
            finally
            {
                // Restarted even when a process cannot be ended, so the monitoring goes on.
                if (_CheckIntervalTimer != null)
                {
                    _CheckIntervalTimer.Start();
                }
            }
        }

        GCHandle hnd;
        IntPtr m_hhook = IntPtr.Zero;

        /// <summary>
        /// Order matters: hook first, then pin its delegate, read the current focus so the state is
        /// right before any event, then build and start the timer.
        /// </summary>
        public void start()
        {
            WinEventDelegate d = new WinEventDelegate(WinEventProc);
            m_hhook = SetWinEventHook(EVENT_SYSTEM_FOREGROUND, EVENT_SYSTEM_FOREGROUND, IntPtr.Zero, d, 0, 0, WINEVENT_OUTOFCONTEXT);
            // Native code holds the only other reference to the delegate; the handle keeps the
            // garbage collector from freeing it while the hook is live.
            hnd = System.Runtime.InteropServices.GCHandle.Alloc(d);
            TestForegroundWindow(GetForegroundWindow());
            tsMaxNotActiveInterval = TimeSpan.FromMilliseconds(_MaxInactiveIntervalValue);
            _CheckIntervalTimer = new Timer();
            _CheckIntervalTimer.Interval = _CheckingIntervalValue;
            _CheckIntervalTimer.Tick += new EventHandler(_CheckIntervalTimer_Tick);
            _CheckIntervalTimer.Start();
            _LastActiveMonitoringProcess = DateTime.Now;
        }

        /// <summary>
        /// Clearing the timer both allows settings to change again and tells a running tick not to
        /// restart it.
        /// </summary>
        public void stop()
        {
            UnhookWinEvent(m_hhook);
            if (hnd.IsAllocated)
                hnd.Free();
            if (_CheckIntervalTimer != null)
            {
                _CheckIntervalTimer.Stop();
                _CheckIntervalTimer = null;
            }
        }

        ~clsInactiveProcessMonitor()
        {
            stop();
        }
        private EventHandler _ProcessNotActive;

        /// <summary>
        /// Lock-free subscribe: if another thread swaps the field between the read and
        /// CompareExchange, the returned value differs from assumedValue and the combine is retried
        /// on the newer list.
        /// </summary>
        public event EventHandler ProcessNotActive
        {
            add
            {
                EventHandler handler = _ProcessNotActive;
                EventHandler assumedValue;
                do
                {
                    assumedValue = handler;
                    EventHandler newValue = (EventHandler)System.Delegate.Combine(assumedValue, value);
                    handler = System.Threading.Interlocked.CompareExchange(ref _ProcessNotActive, newValue, assumedValue);
                }
                while (handler != assumedValue);
            }
            remove
            {
                EventHandler handler = _ProcessNotActive;
                EventHandler assumedValue;
                do
                {
                    assumedValue = handler;
                    EventHandler newValue = (EventHandler)System.Delegate.Remove(assumedValue, value);
                    handler = System.Threading.Interlocked.CompareExchange(ref _ProcessNotActive, newValue, assumedValue);
                }
                while (handler != assumedValue);
            }
        }

        /// <summary>
        /// Handlers run inside the tick handler on the timer's thread, while the timer is stopped.
        /// </summary>
        private void RaiseInactiveEvent()
        {
            if (_ProcessNotActive != null)
                _ProcessNotActive(this, EventArgs.Empty);
        }

        /// <summary>
        /// True while the monitored process owns the foreground window; chooses the idle-input
        /// branch of the tick handler.
        /// </summary>
        bool _IsActiveMonitoringProcessWindow;
        TimeSpan tsMaxNotActiveInterval;
        /// <summary>
        /// Last time the process gained or lost focus, was found not running, or triggered the
        /// event.
        /// </summary>
        DateTime _LastActiveMonitoringProcess;

        private void WinEventProc(IntPtr hWinEventHook, uint eventType, IntPtr hwnd,
            int idObject, int idChild, uint dwEventThread, uint dwmsEventTime)
        {
            // The hook is registered for this event only, so this test always passes.
            if (eventType == EVENT_SYSTEM_FOREGROUND)
            {
                TestForegroundWindow(hwnd);
            }
        }

        private void TestForegroundWindow(IntPtr hwnd)
        {
            // A zero handle means no window has focus; the state then stays as it was.
            if ((int)hwnd > 0)
            {
                Process p;
                UInt32 pID = 0;
                // Returns the owning thread id, zero on failure; pID receives the owning process
                // id.
                if (GetWindowThreadProcessId(hwnd, out pID) != 0)
                {
                    p = Process.GetProcessById((int)pID);
                    // Focus moving between other programs does not touch the stamp; it is reset
                    // only on the change into or out of the monitored process, so the countdown
                    // starts when focus leaves.
                    if (_MonitoringProcsName != "" && _MonitoringProcsName == p.ProcessName.ToUpper())
                    {
                        _IsActiveMonitoringProcessWindow = true;
                        _LastActiveMonitoringProcess = DateTime.Now;
                    }
                    else if (_IsActiveMonitoringProcessWindow)
                    {
                        _LastActiveMonitoringProcess = DateTime.Now;
                        _IsActiveMonitoringProcessWindow = false;
                    }

                }
            }
        }
    }
}
