using System;
using System.Threading;
using System.Windows.Forms;

namespace EFTConnectV3
{
    /// <summary>
    /// Catches the exceptions that nothing else handles, on the UI thread and on every other
    /// thread, and writes them to the log. The program ends only when KillAppOnException is set.
    /// </summary>
    public static class UnhandledExceptionManager
    {
        private static bool m_bKillAppOnException;

        public static bool KillAppOnException
        {
            set => m_bKillAppOnException = value;
        }

        /// <summary>
        /// A console program has no UI thread, so only a windowed one (bConsoleApp false) hooks
        /// the UI thread's exceptions.
        /// </summary>
        public static void AddHandler(bool bConsoleApp)
        {
            AppDomain.CurrentDomain.UnhandledException += OnUnhandledException;
            if (!bConsoleApp)
            {
                Application.ThreadException += OnThreadException;
            }
        }

        private static void OnThreadException(object sender, ThreadExceptionEventArgs e)
        {
            HandleException(e.Exception);
        }

        private static void OnUnhandledException(object sender, UnhandledExceptionEventArgs e)
        {
            HandleException(e.ExceptionObject as Exception);
        }

        private static void HandleException(Exception ex)
        {
            LogType.Log(Utilities.GetAppPath(), LogType.eLogType.eEFTConnectV3, "Unhandled Exception: " + (ex == null ? "Unknown" : ex.ToString()));
            if (m_bKillAppOnException)
            {
                Environment.Exit(1);
            }
        }
    }
}
