using System;
using System.IO;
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
            // Under Mono a named mutex is not seen by other processes, so a lock on a file beside
            // the program keeps a second start out as well.
            FileStream objLockFile = new FileStream(Utilities.GetAppPath() + "EftConnectV3.lock", FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite);
            try
            {
                if (mut.WaitOne(0, false) && LockFile(objLockFile))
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
                objLockFile.Close();
            }
        }

        private static bool LockFile(FileStream objLockFile)
        {
            try
            {
                objLockFile.Lock(0, 1);
                return true;
            }
            catch (IOException)
            {
                return false;
            }
        }

    }
}
