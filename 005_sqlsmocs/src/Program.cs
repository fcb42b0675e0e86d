/*
 * Starts the app on the smo form, which lists a server's databases and shows a chosen database's
 * tables, views and procedures.
 */
using System;
using System.Windows.Forms;

namespace sql_smo_cs
{
    static class Program
    {
        /// <summary>
        /// Der Haupteinstiegspunkt für die Anwendung.
        /// </summary>
        [STAThread]
        static void Main()
        {
            Application.EnableVisualStyles();
            // Must run before any window is created, or it throws.
            Application.SetCompatibleTextRenderingDefault(false);
            Application.Run(new smo());
        }
    }
}
