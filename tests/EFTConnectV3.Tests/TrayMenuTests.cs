/*
 * Runs the program's main form on its own STA thread with a message loop, then checks the tray
 * icon, its three menu items and the message log through calls marshalled onto that thread. The
 * test ends by clicking Exit and waiting for the UI thread and the server to stop.
 */
using System;
using System.Threading;
using System.Windows.Forms;
using Xunit;

namespace EFTConnectV3.Tests
{
    /// <summary>
    /// The tray menu, clicked on the program's own form in this process.
    /// </summary>
    public class TrayMenuTests
    {
        [Fact]
        public void TrayMenu_ShowClearCloseBoxAndExit()
        {
            Form1 objForm = null;
            ManualResetEvent objCreated = new ManualResetEvent(false);
            // The form is created on the new thread so its handle and message loop belong there;
            // the event keeps the test thread from reading objForm before it is assigned.
            Thread objUiThread = new Thread(() =>
            {
                objForm = new Form1();
                objCreated.Set();
                Application.Run(objForm);
            });
            // Windows Forms needs a single-threaded apartment, and the state must be set before
            // Start.
            objUiThread.SetApartmentState(ApartmentState.STA);
            objUiThread.Start();
            Assert.True(objCreated.WaitOne(30000));
            Assert.True(Till.WaitForServer(30000));
            // Every read and click goes through Invoke, which runs the delegate on the UI thread,
            // blocks until it finishes and returns its value for the asserts to cast.
            Func<Func<object>, object> OnUi = fn => objForm.Invoke(fn);

            Assert.True((bool)OnUi(() => objForm.NotifyIcon1.Visible), "icon");
            Assert.Equal("Show|Clear Messages|Exit", (string)OnUi(() => string.Join("|", new[] { objForm.ShowToolStripMenuItem.Text, objForm.ClearMessagesToolStripMenuItem.Text, objForm.ExitToolStripMenuItem.Text })));
            Assert.True((int)OnUi(() => objForm.lstServerLog.Items.Count) >= 2, "rows " + OnUi(() => objForm.lstServerLog.Items.Count));

            Assert.False((bool)OnUi(() => objForm.Visible), "hidden at start");
            OnUi(() => { objForm.ShowToolStripMenuItem.PerformClick(); return null; });
            Assert.True((bool)OnUi(() => objForm.Visible), "visible");
            Assert.Equal("Hide", (string)OnUi(() => objForm.ShowToolStripMenuItem.Text));

            OnUi(() => { objForm.ClearMessagesToolStripMenuItem.PerformClick(); return null; });
            Assert.Equal(0, (int)OnUi(() => objForm.lstServerLog.Items.Count));

            // Closing leaves the form hidden but not disposed, which the next two asserts check.
            OnUi(() => { objForm.Close(); return null; });
            Assert.False((bool)OnUi(() => objForm.Visible));
            Assert.False((bool)OnUi(() => objForm.IsDisposed));

            // BeginInvoke posts the click without waiting, leaving the test thread free to join
            // the UI thread once Exit ends Application.Run.
            objForm.BeginInvoke(new Action(() => objForm.ExitToolStripMenuItem.PerformClick()));
            Assert.True(objUiThread.Join(30000));
            Assert.True(Till.WaitForServerGone(10000));
        }
    }
}
