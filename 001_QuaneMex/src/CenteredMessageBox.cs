/*
 * Shows a standard message box centered over a given owner form instead of where Windows would
 * place it. Show records the owner in shared static state and installs a CBT hook on the current
 * thread only, then calls MessageBox.Show. When the hook sees the box being activated, HookProc
 * measures the box, moves it to the middle of the owner's bounds and removes the hook. Show
 * removes the hook again after the box closes and returns the button the user chose.
 */
using System;
using System.Windows.Forms;
using System.Runtime.InteropServices;

namespace QuaneMex
{
    public static class CenteredMessageBox
    {
        private static Form _owner;
        private static IntPtr _hook = IntPtr.Zero;
        private delegate IntPtr HookProcDelegate(int nCode, IntPtr wParam, IntPtr lParam);
        /// <summary>
        /// Held in a static field so the delegate handed to native code stays reachable for as long
        /// as the hook is installed.
        /// </summary>
        private static HookProcDelegate _hookDelegate;

        [DllImport("user32.dll")]
        private static extern IntPtr SetWindowsHookEx(int idHook, HookProcDelegate lpfn,
            IntPtr hMod, uint dwThreadId);

        [DllImport("user32.dll")]
        private static extern bool UnhookWindowsHookEx(IntPtr hhk);

        [DllImport("user32.dll")]
        private static extern IntPtr CallNextHookEx(IntPtr hhk, int nCode,
            IntPtr wParam, IntPtr lParam);

        [DllImport("user32.dll")]
        private static extern bool GetWindowRect(IntPtr hwnd, out RECT rect);

        [DllImport("user32.dll")]
        private static extern bool MoveWindow(IntPtr hwnd, int x, int y,
            int w, int h, bool repaint);

        private const int WH_CBT    = 5;
        private const int HCBT_ACTIVATE = 5;

        [StructLayout(LayoutKind.Sequential)]
        private struct RECT { public int Left, Top, Right, Bottom; }

        [DllImport("kernel32.dll")]
        private static extern uint GetCurrentThreadId();

        public static DialogResult Show(Form owner, string text,
            string caption, MessageBoxButtons buttons, MessageBoxIcon icon)
        {
            // The owner and the delegate must be set before the hook is installed, because
            // HookProc reads _owner as soon as the box activates.
            _owner = owner;
            _hookDelegate = HookProc;
            _hook = SetWindowsHookEx(WH_CBT, _hookDelegate, IntPtr.Zero, GetCurrentThreadId());
            var result = MessageBox.Show(owner, text, caption, buttons, icon);
            UnhookWindowsHookEx(_hook);
            return result;
        }

        private static IntPtr HookProc(int nCode, IntPtr wParam, IntPtr lParam)
        {
            // On activation wParam carries the message box's window handle; every other hook code
            // is passed on unchanged.
            if (nCode == HCBT_ACTIVATE)
            {
                IntPtr hMsg = wParam;
                var ownerBounds = _owner.Bounds;
                RECT msgRect;
                GetWindowRect(hMsg, out msgRect);
                int msgW = msgRect.Right - msgRect.Left;
                int msgH = msgRect.Bottom - msgRect.Top;
                // For example, owner Left 100 and Width 800 with a box 300 wide gives x = 100 +
                // (800 - 300) / 2 = 350.
                int x = ownerBounds.Left + (ownerBounds.Width  - msgW) / 2;
                int y = ownerBounds.Top  + (ownerBounds.Height - msgH) / 2;
                MoveWindow(hMsg, x, y, msgW, msgH, false);
                // Unhooking after the first activation keeps later activations of the same box
                // from being moved again.
                UnhookWindowsHookEx(_hook);
            }
            return CallNextHookEx(_hook, nCode, wParam, lParam);
        }
    }
}
