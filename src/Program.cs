/*
 * Starts the editor: enables visual styles, turns off compatible text rendering, and runs the main
 * form until it closes.
 */
using System;
using System.Windows.Forms;

namespace RMSEdit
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
