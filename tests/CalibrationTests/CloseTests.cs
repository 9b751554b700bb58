/*
 * Starts calibration.exe under mono in a fresh temporary directory and waits for its log.txt as
 * the sign it is running. It then finds the window by the version in its title with xdotool and
 * sends it a WM_DELETE_WINDOW client message through Xlib. The test expects the process to exit
 * with code 0 and the END line to be in the log.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Runtime.InteropServices;
using Xunit;

namespace CalibrationTests
{
    // Closing ends the process, so the program runs in a process of its own, closed as a window manager would.
    public class CloseTests
    {
        [DllImport("libX11.so.6")]
        private static extern IntPtr XOpenDisplay(IntPtr name);

        [DllImport("libX11.so.6")]
        private static extern IntPtr XInternAtom(IntPtr display, string name, bool onlyIfExists);

        [DllImport("libX11.so.6")]
        private static extern int XSendEvent(IntPtr display, IntPtr window, bool propagate, IntPtr mask, long[] ev);

        [DllImport("libX11.so.6")]
        private static extern int XCloseDisplay(IntPtr display);

        /// <summary>
        /// Stdout is read to the end before WaitForExit, so a child that fills the pipe cannot
        /// block while the test waits on it.
        /// </summary>
        private static string Run(string file, string args)
        {
            Process p = Process.Start(new ProcessStartInfo(file, args) { UseShellExecute = false, RedirectStandardOutput = true });
            string output = p.StandardOutput.ReadToEnd();
            p.WaitForExit();
            return output;
        }

        [Fact]
        public void ClosingTheWindowLogsEndAndExits()
        {
            string dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName;
            string log = Path.Combine(dir, "log.txt");
            Process app = Process.Start(new ProcessStartInfo("mono", "\"" + Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "calibration.exe") + "\"")
                { WorkingDirectory = dir, UseShellExecute = false });
            // Up to 20 s are allowed for mono to start the program and write its first log line.
            Assert.True(FormHost.Until(() => File.Exists(log), 20000));
            string window = "";
            // xdotool prints the id of each matching window as a decimal number, which is parsed
            // below as the target window.
            FormHost.Until(() => (window = Run("xdotool", "search --name V1.3.3").Trim()) != "", 10000);

            IntPtr display = XOpenDisplay(IntPtr.Zero);
            // The array lays out an XClientMessageEvent for a 64-bit system with one 8-byte slot
            // per field: type, serial, send_event, display, window, message_type, format, then
            // data.l[0]. Its 24 slots give the size of the XEvent union.
            long[] ev = new long[24];
            ev[0] = 33; // ClientMessage
            ev[3] = (long)display;
            ev[4] = long.Parse(window);
            ev[5] = (long)XInternAtom(display, "WM_PROTOCOLS", false);
            // Format 32 makes the data be read as longs, so data.l[0] carries the WM_DELETE_WINDOW
            // atom.
            ev[6] = 32;
            ev[7] = (long)XInternAtom(display, "WM_DELETE_WINDOW", false);
            // With an empty event mask, Xlib delivers the event to the client that created the
            // window, which is the program under test.
            XSendEvent(display, (IntPtr)ev[4], false, IntPtr.Zero, ev);
            XCloseDisplay(display);

            bool exited = app.WaitForExit(10000);
            // A process that is still running is killed before the assertion fails, so it does not
            // outlive the test.
            if (!exited) app.Kill();
            Assert.True(exited);
            Assert.Equal(0, app.ExitCode);
            Assert.Contains("====================== END ========================", File.ReadAllText(log));
        }
    }
}
