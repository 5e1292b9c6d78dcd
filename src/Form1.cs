/*
 * Runs a hidden tray window that hosts a TCP server on port 29000, logs connections and messages
 * to a list view, and passes each client session's packets to a transaction object. The first
 * packet of a session picks the transaction class from its "EftType" value. The object is stored
 * under the session key, reused for later packets and removed on disconnect. Server events can
 * arrive off the UI thread, so AddListBoxItem and SafeSetIcon re-post themselves to it. A
 * process-wide dictionary, guarded by _lock, shares one PsdkInstance per IP and comms mode.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Windows.Forms;

namespace EFTConnectV3
{
	[DesignerGenerated]
	public class Form1 : Form
	{
		/// <summary>
		/// Builds one log row for lstServerLog. The row's Text is the timestamp, the first sub-item
		/// is "0" and the second sub-item is the message.
		/// </summary>
		public class ListItemObject
		{
			private ListViewItem m_objItem = new ListViewItem();

			public ListViewItem ListItem => m_objItem;

			public ListItemObject(string szItem3)
			{
				AddItem(1, Conversions.ToString(DateTime.Now));
				AddItem(2, "0");
				AddItem(3, szItem3);
			}

			/// <summary>
			/// The row depends on call order. iNo 1 sets the item Text, and any other value appends
			/// a sub-item after those already added, whatever its number.
			/// </summary>
			public void AddItem(int iNo, string szText)
			{
				if (iNo == 1)
				{
					m_objItem.Text = szText;
					return;
				}
				m_objItem.SubItems.Add(szText);
			}
		}

		private delegate void SetIcon(Icon objIcon);

		private delegate void SetTextCallback(ListView objList, ListItemObject objItem);

		private TcpServerEx _m_objServer;

		private const int ENQ = 5;

		private const int ACK = 6;

		private const int NAK = 21;

		private const int STX = 2;

		private const int ETX = 3;

		private const int EOT = 4;

		private readonly SetIcon objDelegateSetIcon;

		private readonly string m_szAppPath = string.Empty;

		private bool m_bExitFromMenu;

		/// <summary>
		/// Maps a server session key to the cTransactionBase handling that session. It is filled by
		/// m_objServer_OnPacketsRecieved and emptied per session by m_objServer_OnDisconnect.
		/// </summary>
		private Hashtable m_arrTransactions = new Hashtable();

		private object m_objAddItemLock = new object();

		/// <summary>
		/// Keyed by the IP, a colon and the integer value of the comms mode, so mode value 2 gives
		/// "&lt;ip&gt;:2". It is static, so all forms share it, and every access goes through
		/// _lock.
		/// </summary>
		private static System.Collections.Generic.Dictionary<string, PsdkInstance> m_arrPsdkInstance = new System.Collections.Generic.Dictionary<string, PsdkInstance>();

		public static object _lock = new object();

		private IContainer components;

		internal ListView lstServerLog;

		internal ColumnHeader ColumnHeader1;

		internal ColumnHeader ColumnHeader2;

		internal ColumnHeader ColumnHeader5;

		internal NotifyIcon NotifyIcon1;

		internal ContextMenuStrip ContextMenuStrip1;

		internal ToolStripMenuItem ShowToolStripMenuItem;

		internal ToolStripMenuItem ClearMessagesToolStripMenuItem;

		internal ToolStripMenuItem ExitToolStripMenuItem;

		/// <summary>
		/// Swapping the server moves the three event handlers from the old instance to the new one.
		/// Assigning null, as ExitApp does, only detaches them.
		/// </summary>
		private TcpServerEx m_objServer
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			get
			{
				return _m_objServer;
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			set
			{
				if (_m_objServer != null)
				{
					_m_objServer.OnPacketsRecieved -= m_objServer_OnPacketsRecieved;
					_m_objServer.OnConnect -= m_objServer_OnConnect;
					_m_objServer.OnDisconnect -= m_objServer_OnDisconnect;
				}
				_m_objServer = value;
				if (_m_objServer != null)
				{
					_m_objServer.OnPacketsRecieved += m_objServer_OnPacketsRecieved;
					_m_objServer.OnConnect += m_objServer_OnConnect;
					_m_objServer.OnDisconnect += m_objServer_OnDisconnect;
				}
			}
		}

		/// <summary>
		/// Copies the values while holding _lock, so callers can walk the returned list while other
		/// threads add instances.
		/// </summary>
		public System.Collections.Generic.List<PsdkInstance> GetPsdkInstances()
		{
			System.Collections.Generic.List<PsdkInstance> list = new System.Collections.Generic.List<PsdkInstance>();
			lock (_lock)
			{
				foreach (PsdkInstance value in m_arrPsdkInstance.Values)
				{
					list.Add(value);
				}
				return list;
			}
		}

		/// <summary>
		/// Returns null for a null or empty IP. iEftNo is not part of the key, so a later call with
		/// the same IP and mode gets the first instance, whatever iEftNo it passes. The lookup and
		/// the creation happen under one lock, so concurrent callers never create two instances for
		/// one key.
		/// </summary>
		public PsdkInstance GetPsdkInstance(string szIP, PsdkInstance.CommsMode commsMode, int iEftNo)
		{
			PsdkInstance result = null;
			if (!string.IsNullOrEmpty(szIP))
			{
				string key = szIP + ":" + ((int)commsMode).ToString();
				lock (_lock)
				{
					if (m_arrPsdkInstance.ContainsKey(key))
					{
						result = m_arrPsdkInstance[key];
						return result;
					}
					result = new PsdkInstance(szIP, commsMode, iEftNo, m_szAppPath);
					m_arrPsdkInstance.Add(key, result);
					return result;
				}
			}
			return result;
		}

		public Form1()
		{
			m_objServer = null;
			// The delegate must exist before SafeSetIcon can be called from another thread.
			objDelegateSetIcon = SafeSetIcon;
			InitializeComponent();
			// The server is assigned through the property, which hooks its events. It is only
			// started later, in Form1_Load.
			m_objServer = new TcpServerEx();
			m_szAppPath = Utilities.GetAppPath();
			NotifyIcon1.ContextMenuStrip = ContextMenuStrip1;
			NotifyIcon1.Text = "EFTConnect";
			NotifyIcon1.Icon = EFTConnectV3.My.Resources.Resources.Icon1;
			NotifyIcon1.Visible = true;
			MenuStrip menuStrip = new MenuStrip();
			menuStrip.ContextMenuStrip = ContextMenuStrip1;
			base.MainMenuStrip = menuStrip;
			Hide();
		}

		private void NotifyIcon1_Click(object sender, EventArgs e)
		{
		}

		private void ExitToolStripMenuItem_Click(object sender, EventArgs e)
		{
			m_bExitFromMenu = true;
			ExitApp(true);
		}

		private void ClearMessagesToolStripMenuItem_Click(object sender, EventArgs e)
		{
			lstServerLog.Items.Clear();
		}

		/// <summary>
		/// Stops the server before disposing the tray icon, and ignores any failure while disposing
		/// it. The form and the message loop are ended only when bCloseForm is true.
		/// </summary>
		private void ExitApp(bool bCloseForm)
		{
			if (m_objServer != null)
			{
				m_objServer.StopServer();
				m_objServer = null;
			}
			try
			{
				NotifyIcon1.Dispose();
			}
			catch (Exception)
			{
			}
			if (bCloseForm)
			{
				Close();
				Application.ExitThread();
				Application.Exit();
			}
		}

		/// <summary>
		/// Toggles the window. A visible modal form switches between minimized and maximized, and a
		/// visible modeless form is hidden. A hidden form is shown maximized and topmost, and the
		/// menu item then reads "Hide".
		/// </summary>
		private void OnDblClickIcon()
		{
			if (Visible)
			{
				if (base.Modal)
				{
					if (base.WindowState == FormWindowState.Minimized)
					{
						base.WindowState = FormWindowState.Maximized;
					}
					else
					{
						base.WindowState = FormWindowState.Minimized;
					}
				}
				else
				{
					HideForm();
				}
				return;
			}
			ShowToolStripMenuItem.Text = "Hide";
			Show();
			BringToFront();
			base.WindowState = FormWindowState.Maximized;
			base.TopMost = true;
		}

		private void Form1_Load(object sender, EventArgs e)
		{
			// Showing the form goes on after Load, so the hide is queued to run after it.
			BeginInvoke(new MethodInvoker(HideForm));
			Utilities.CreateFolder(m_szAppPath + "LogFiles");
			LogType.ClearOldLogFiles(m_szAppPath);
			AddListBoxItem(lstServerLog, new ListItemObject("Welcome To EFTConnect " + Utilities.FileVersionString(Assembly.GetExecutingAssembly())));
			// The server gets port 29000, the EOT and STX control-character values and UTF-8
			// encoding. PortNo is read back in both outcomes for the log line.
			if (m_objServer.StartServer(29000, m_szAppPath, EOT, STX, TcpServerEx.eEncodingMethod.eUTF8))
			{
				AddListBoxItem(lstServerLog, new ListItemObject("Server Started On Port: " + Conversions.ToString(m_objServer.PortNo)));
			}
			else
			{
				AddListBoxItem(lstServerLog, new ListItemObject("Failed To Start Server On Port: " + Conversions.ToString(m_objServer.PortNo)));
			}
			SafeSetIcon(EFTConnectV3.My.Resources.Resources.Icon1);
		}

		public void SafeSetIcon(Icon objIcon)
		{
			if (InvokeRequired)
			{
				try
				{
					BeginInvoke(objDelegateSetIcon, new object[1]
					{
						objIcon
					});
				}
				catch (Exception)
				{
				}
				return;
			}
			try
			{
				NotifyIcon1.Icon = objIcon;
			}
			catch (Exception)
			{
			}
		}

		/// <summary>
		/// When called off the UI thread, it posts itself to the UI thread and returns without
		/// waiting. Each step has its own try, so a failure to select, focus or scroll does not
		/// stop the rest.
		/// </summary>
		public void AddListBoxItem(ListView objList, ListItemObject objItem)
		{
			if (InvokeRequired)
			{
				try
				{
					BeginInvoke(new SetTextCallback(AddListBoxItem), objList, objItem);
				}
				catch (Exception)
				{
				}
				return;
			}
			lock (m_objAddItemLock)
			{
				ListViewItem listViewItem;
				try
				{
					listViewItem = objList.Items.Add(objItem.ListItem);
				}
				catch (Exception)
				{
					listViewItem = null;
				}
				if (listViewItem != null)
				{
					try
					{
						listViewItem.Selected = true;
					}
					catch (Exception)
					{
					}
					try
					{
						objList.FocusedItem = objItem.ListItem;
					}
					catch (Exception)
					{
					}
					try
					{
						listViewItem.EnsureVisible();
					}
					catch (Exception)
					{
					}
					try
					{
						// After the 301st row is added, the whole list is cleared, including that
						// new row. The row is still written to the log file below, because
						// listViewItem keeps the reference.
						if (objList.Items.Count > 300)
						{
							objList.Items.Clear();
						}
					}
					catch (Exception)
					{
					}
					if (objList.Name == "lstServerLog" && listViewItem.SubItems != null && listViewItem.SubItems.Count >= 1)
					{
						// SubItems[0] is the item Text, so index 2 is the message added third by
						// ListItemObject.
						LogType.Log(m_szAppPath, LogType.eLogType.eEFTConnectV3, listViewItem.SubItems[2].Text);
					}
				}
			}
		}

		/// <summary>
		/// Every packet is shown in the list first. A transaction is only created when the session
		/// key is not yet stored.
		/// </summary>
		private void m_objServer_OnPacketsRecieved(object sender, TcpServerEx.TCPServerEventArgs e)
		{
			AddListBoxItem(lstServerLog, new ListItemObject("Client Data: " + e.Message));
			cTransactionBase objTransaction = null;
			if (m_arrTransactions.ContainsKey(e.SessionKey))
			{
				objTransaction = (cTransactionBase)m_arrTransactions[e.SessionKey];
			}
			else
			{
				SimpleJSONRead objParse = new SimpleJSONRead(e.Message);
				cTransactionBase.eEFTSystem eEftType = (cTransactionBase.eEFTSystem)objParse.GetInteger("EftType");
				try
				{
					switch (eEftType)
					{
					// eSagePay and eSagePayDirect both create a cSagePayTransaction. Any unlisted
					// EftType value falls to a plain cTransactionBase.
					case cTransactionBase.eEFTSystem.eSagePay:
						objTransaction = new cSagePayTransaction(this);
						objTransaction.m_szAppPath = m_szAppPath;
						break;
					case cTransactionBase.eEFTSystem.eSagePayDirect:
						objTransaction = new cSagePayTransaction(this);
						objTransaction.m_szAppPath = m_szAppPath;
						break;
					case cTransactionBase.eEFTSystem.eVerifonePsdk:
						objTransaction = new cVerifonePsdkTransaction(this, e.SessionKey);
						objTransaction.m_szAppPath = m_szAppPath;
						break;
					case cTransactionBase.eEFTSystem.ePAX:
						objTransaction = new cPAXTransaction(this);
						objTransaction.m_szAppPath = m_szAppPath;
						break;
					default:
						objTransaction = new cTransactionBase();
						objTransaction.m_szAppPath = m_szAppPath;
						break;
					}
					if (objTransaction != null)
					{
						m_arrTransactions.Add(e.SessionKey, objTransaction);
					}
				}
				catch (Exception ex)
				{
					// When construction fails, nothing is stored, so the session's next packet is
					// parsed again. The substitute base object sends the exception reply and then
					// also receives ProcessPosRequest below.
					AddListBoxItem(lstServerLog, new ListItemObject("Exception: " + ex.Message));
					objTransaction = new cTransactionBase();
					objTransaction.m_szAppPath = m_szAppPath;
					objTransaction.SendException(ref e, m_objServer, ex);
				}
			}
			if (objTransaction != null)
			{
				try
				{
					objTransaction.ProcessPosRequest(ref e, m_objServer);
				}
				catch (Exception ex)
				{
					// A failure here replaces the session's stored transaction only for this call.
					// The stored object stays in m_arrTransactions.
					AddListBoxItem(lstServerLog, new ListItemObject("Exception From ProcessPosRequest: " + ex.Message));
					objTransaction = new cTransactionBase();
					objTransaction.m_szAppPath = m_szAppPath;
					objTransaction.SendException(ref e, m_objServer, ex);
				}
			}
		}

		private void m_objServer_OnConnect(object sender, TcpServerEx.TCPServerEventArgs e)
		{
			AddListBoxItem(lstServerLog, new ListItemObject("Client Connected: " + e.ClientIP));
		}

		private void m_objServer_OnDisconnect(object sender, TcpServerEx.TCPServerEventArgs e)
		{
			AddListBoxItem(lstServerLog, new ListItemObject("Client Disconnected: " + e.ClientIP));
			// Disconnect is called before the entry is removed. Sessions that never sent a packet
			// have no entry and are only logged.
			if (m_arrTransactions.ContainsKey(e.SessionKey))
			{
				((cTransactionBase)m_arrTransactions[e.SessionKey]).Disconnect(ref e);
				m_arrTransactions.Remove(e.SessionKey);
			}
		}

		private void ShowToolStripMenuItem_Click(object sender, EventArgs e)
		{
			OnDblClickIcon();
		}

		/// <summary>
		/// Closing by any means other than the Exit menu is cancelled, and the window is hidden
		/// instead, so the server keeps running.
		/// </summary>
		private void Form1_FormClosing(object sender, FormClosingEventArgs e)
		{
			if (!m_bExitFromMenu)
			{
				e.Cancel = true;
				HideForm();
			}
		}

		private void HideForm()
		{
			ShowToolStripMenuItem.Text = "Show";
			base.TopMost = false;
			SendToBack();
			Hide();
		}

		/// <summary>
		/// components owns the tray icon and the context menu, so disposing it releases both.
		/// </summary>
		[DebuggerNonUserCode]
		protected override void Dispose(bool disposing)
		{
			try
			{
				if (disposing && components != null)
				{
					components.Dispose();
				}
			}
			finally
			{
				base.Dispose(disposing);
			}
		}

		/// <summary>
		/// The three columns Date, Thread and Data match the three values that ListItemObject fills
		/// in. The form starts minimized and out of the taskbar.
		/// </summary>
		[DebuggerStepThrough]
		private void InitializeComponent()
		{
			components = new Container();
			lstServerLog = new ListView();
			ColumnHeader1 = new ColumnHeader();
			ColumnHeader2 = new ColumnHeader();
			ColumnHeader5 = new ColumnHeader();
			NotifyIcon1 = new NotifyIcon(components);
			ContextMenuStrip1 = new ContextMenuStrip(components);
			ShowToolStripMenuItem = new ToolStripMenuItem();
			ClearMessagesToolStripMenuItem = new ToolStripMenuItem();
			ExitToolStripMenuItem = new ToolStripMenuItem();
			ContextMenuStrip1.SuspendLayout();
			SuspendLayout();
			lstServerLog.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
			lstServerLog.Columns.AddRange(new ColumnHeader[3] { ColumnHeader1, ColumnHeader2, ColumnHeader5 });
			lstServerLog.Font = new Font("Microsoft Sans Serif", 8.25f, FontStyle.Regular, GraphicsUnit.Point, 0);
			lstServerLog.FullRowSelect = true;
			lstServerLog.HideSelection = false;
			lstServerLog.Location = new Point(12, 12);
			lstServerLog.MultiSelect = false;
			lstServerLog.Name = "lstServerLog";
			lstServerLog.Size = new Size(457, 281);
			lstServerLog.TabIndex = 4;
			lstServerLog.UseCompatibleStateImageBehavior = false;
			lstServerLog.View = View.Details;
			ColumnHeader1.Text = "Date";
			ColumnHeader1.Width = 100;
			ColumnHeader2.Text = "Thread";
			ColumnHeader2.Width = 100;
			ColumnHeader5.Text = "Data";
			ColumnHeader5.Width = 600;
			NotifyIcon1.Text = "EFTConnect";
			NotifyIcon1.Visible = true;
			NotifyIcon1.Click += NotifyIcon1_Click;
			ContextMenuStrip1.Items.AddRange(new ToolStripItem[3] { ShowToolStripMenuItem, ClearMessagesToolStripMenuItem, ExitToolStripMenuItem });
			ContextMenuStrip1.Name = "ContextMenuStrip1";
			ContextMenuStrip1.RenderMode = ToolStripRenderMode.Professional;
			ContextMenuStrip1.Size = new Size(156, 70);
			ShowToolStripMenuItem.Name = "ShowToolStripMenuItem";
			ShowToolStripMenuItem.Size = new Size(155, 22);
			ShowToolStripMenuItem.Text = "Show";
			ShowToolStripMenuItem.Click += ShowToolStripMenuItem_Click;
			ClearMessagesToolStripMenuItem.Name = "ClearMessagesToolStripMenuItem";
			ClearMessagesToolStripMenuItem.Size = new Size(155, 22);
			ClearMessagesToolStripMenuItem.Text = "Clear Messages";
			ClearMessagesToolStripMenuItem.Click += ClearMessagesToolStripMenuItem_Click;
			ExitToolStripMenuItem.Name = "ExitToolStripMenuItem";
			ExitToolStripMenuItem.Size = new Size(155, 22);
			ExitToolStripMenuItem.Text = "Exit";
			ExitToolStripMenuItem.Click += ExitToolStripMenuItem_Click;
			AutoScaleDimensions = new SizeF(6f, 13f);
			AutoScaleMode = AutoScaleMode.Font;
			ClientSize = new Size(481, 305);
			ContextMenuStrip = ContextMenuStrip1;
			Controls.Add(lstServerLog);
			Name = "Form1";
			ShowInTaskbar = false;
			Text = "EFTConnect";
			WindowState = FormWindowState.Minimized;
			FormClosing += Form1_FormClosing;
			Load += Form1_Load;
			ContextMenuStrip1.ResumeLayout(false);
			ResumeLayout(false);
		}
	}
}
