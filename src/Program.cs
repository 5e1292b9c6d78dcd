using System;
using System.Threading;
using System.Windows.Forms;

namespace EFTConnectV3
{
    static class Program
    {
        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        [STAThread]
        static void Main()
        {
            // Checks for existing instance and brings down. 
            Mutex mut = new Mutex(false, "EftConnectV3");
            try
            {
                if (mut.WaitOne(0, false))
                {
                    Application.EnableVisualStyles();
                    Application.SetCompatibleTextRenderingDefault(false);
                    UnhandledExceptionManager.KillAppOnException = false;
                    UnhandledExceptionManager.AddHandler(false);

                    Application.Run(new Form1());
                }
                else
                    return;
            }
            finally
            {
                if (mut != null)
                {
                    mut.Close();
                    mut = null;
                }
            }
        }

    }
}
