/*
 * Brings a process's main window to the foreground through two user32 calls: the first restores
 * the window and the second activates it.
 */
using System;
using System.Diagnostics;
using System.Runtime.InteropServices;

namespace OfficeCommand.Processes {
    public static class WindowUtils {
        public const int SW_RESTORE = 9;

        [DllImport("user32.dll")]
        public static extern bool ShowWindowAsync(System.Runtime.InteropServices.HandleRef hWnd, int nCmdShow);

        [DllImport("user32.dll")]
        public static extern bool SetForegroundWindow(IntPtr WindowHandle);

        /// <summary>
        /// GetProcessById throws ArgumentException when no process has the id; the window is
        /// restored first so that a minimised window is shown before it is activated.
        /// </summary>
        public static void BringToFront(int processId) {
            Process process = Process.GetProcessById(processId);
            IntPtr mainWindowHandle = process.MainWindowHandle;

            ShowWindowAsync(new HandleRef(null, mainWindowHandle), WindowUtils.SW_RESTORE);
            SetForegroundWindow(process.MainWindowHandle);
        }
    }
}
