/*
 * Starts the utility by enabling visual styles and running MainForm as the main window on a
 * single-threaded apartment thread.
 */
using System;
using System.Windows.Forms;

namespace NR800Utility
{
    internal static class Program
    {
        /// <summary>
        /// 應用程式的主要進入點。
        /// </summary>
        [STAThread]
        static void Main()
        {
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            // Blocks until MainForm closes.
            Application.Run( new MainForm() );
        }
    }
}
