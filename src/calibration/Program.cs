/*
 * Runs the calibration form only when no other process holds the named mutex "calibration". A
 * second start posts message 45232 instead, which the form's message filter answers by restoring
 * its window, and then exits.
 */
using System;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;

namespace calibration
{
    static class Program
    {
        [DllImport("user32.dll")]
        private static extern bool PostMessage(IntPtr hWnd, int msg, IntPtr wParam, IntPtr lParam);

        [STAThread]
        static void Main()
        {
            bool first;
            // The mutex stays held until Application.Run returns, so the check covers the whole
            // life of the first instance.
            using (new Mutex(true, "calibration", out first))
            {
                if (!first)
                {
                    // 通知已运行的实例显示主窗口
                    PostMessage((IntPtr)0xffff, 45232, IntPtr.Zero, IntPtr.Zero);
                    return;
                }
                Application.Run(new calibration());
            }
        }
    }
}
