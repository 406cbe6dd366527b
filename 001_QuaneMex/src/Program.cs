/*
 * Starts the WinForms application with visual styles and runs MainForm on an STA main thread.
 */
using System;
using System.Windows.Forms;

namespace QuaneMex
{
    static class Program
    {
        [STAThread]
        static void Main()
        {
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            Application.Run(new MainForm());
        }
    }
}
