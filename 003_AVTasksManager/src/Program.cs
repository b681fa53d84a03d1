using System;
using System.Windows.Forms;
using System.Threading;

namespace AVTasksManager
{
    static class Program
    {
        /// <summary>
        /// Kept in a static field so that the named mutex stays referenced for the whole life of
        /// the process.
        /// </summary>
        private static Mutex _mutex;

        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        [STAThread]
        static void Main()
        {
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);

            // Check if the task manager is not running yet (1 instance is enough)
            bool createdNew;
            // createdNew is false when another process already holds this name. In that case this
            // instance exits without showing a form.
            _mutex = new Mutex(true, "AVTasksManagerMutext", out createdNew);

            if (createdNew)
                Application.Run(new MainForm());
            else
                Application.Exit();
        }
    }
}
