/*
 * Hosts a web server behind a small tray window. Startup reads the application's .config file,
 * builds a Server from its port and directory entries, and runs Server.Start on a worker thread.
 * Start and Stop share _server, _serverThread and _running, and they switch the buttons, menus and
 * tray tooltip through EnableStart and EnableStop. A FileSystemWatcher rereads the config when it
 * is written: it hands the new directory list to the running server, or stops the server when no
 * directories remain. Close and minimize only hide the window, so the Exit menu is the way to
 * quit.
 */
using System;
using System.Collections;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Text;
using System.Threading;
using System.ComponentModel;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using GalvaVik.Configuration;

namespace GalvaVik.Cassini.PWSApp
{
	public class PWSAppForm : System.Windows.Forms.Form
	{
		private System.ComponentModel.IContainer components;

		/// <summary>
		/// Used when the config has no PortNumber key.
		/// </summary>
		private	int				_portNumber = 80;
		private const string	_appName	= "GalvaVik Personal Web Server";

		/// <summary>
		/// Rebuilt from the config before each start and on each config change, then passed to
		/// Server.
		/// </summary>
		private ArrayList		_virtualDirectories;
		private Thread			_serverThread;
		private Server			_server;
		/// <summary>
		/// True only from a successful thread start until Stop. Stop returns early while it is
		/// false.
		/// </summary>
		private bool			_running;
		/// <summary>
		/// Write time recorded at the last read, so watcher events for unchanged content can be
		/// ignored.
		/// </summary>
		private DateTime		_configLastWrite;
		private int				_logLevel = LOG_NORMAL;
		private string			_logFileName = null;
				
		public int LogLevel
		{
			get {return _logLevel;}
			set {_logLevel = value;}
		}
		public string LogFileName
		{
			get 
			{
				if (_logFileName == null)
				{
					// Defaults to the executable path plus ".log", so the log sits beside the
					// ".config" file.
					_logFileName = Application.ExecutablePath + ".log";
				}
				return _logFileName;
			}
			set {_logFileName = value;}
		}


		[STAThread]
		public static int Main(String[] args)
		{
			// The running process is counted too, so more than one match means another instance is
			// already running.
			Process[] oProcesses = Process.GetProcessesByName("PWSApp");
			if (oProcesses.Length > 1)
			{
				MessageBox.Show("GalvaVik Personal Web Server is already running.",
								_appName,
								MessageBoxButtons.OK,
								MessageBoxIcon.Error);
				Application.Exit();
				return -1;
			}

			// The form is already closed when its start failed.
			PWSAppForm form = new PWSAppForm(args);
			if (!form.IsDisposed)
			{
				Application.Run(form);
			}
						
			return 0;
		}


		public PWSAppForm(string[] args)
		{
			_virtualDirectories	= new ArrayList();

			InitializeComponent();

			// Create FileSystemWatcher instance to watch for changes to config file.
			FileSystemWatcher fw			= new FileSystemWatcher();
			fw.Path							= Application.StartupPath;
			fw.NotifyFilter					= NotifyFilters.LastWrite;
			fw.Filter						= "*.config";
			// The filter matches every .config file in the folder. OnConfigFileChanged compares
			// write times to ignore writes to other files.
			fw.Changed						+= new FileSystemEventHandler(OnConfigFileChanged);
			// Raises the Changed events on the form's UI thread, so the handler can touch controls
			// and the non-thread-safe ArrayList.
			fw.SynchronizingObject			= this;
			fw.EnableRaisingEvents			= true;

			_running = false;
			EnableStart();
			// The server starts as soon as the form is built, without waiting for the user.
			Start();
		}

		private void Start()
		{
			LogMessage("Starting...", LOG_NORMAL);
			statusBarPanel1.Text = "Starting...";

			_virtualDirectories.Clear();
			ReadConfiguration();
			// A config that can't be read has shown its error and closed the form.
			if (IsDisposed)
			{
				return;
			}
			this.labelPortVal.Text = _portNumber.ToString();

			try
			{
				// Stop sets _server to null, so a restart builds a new Server with the freshly
				// read port and directories.
				if (_server == null)
				{
					LogMessage("Instantiating Server...", LOG_NORMAL);
					_server = new Server(_portNumber, _virtualDirectories, LogFileName, LogLevel);
				}

				LogMessage("Starting Server...", LOG_NORMAL);
				// Server.Start runs on its own thread, so the message loop stays responsive.
				_serverThread = new Thread(new ThreadStart(_server.Start));
				if (_serverThread != null)
				{
					_serverThread.Start();
					_running = true;
				}
				else
				{
					LogMessage("Failed to start server thread!", LOG_NORMAL);
				}
			}
			catch (System.Exception e)
			{
				LogMessage("Exception: " + e.Message, LOG_NORMAL);
				ShowError(e.Message);
				Close();
			}

			if (_running)
			{
				EnableStop();
				LogMessage("Running", LOG_NORMAL);
				statusBarPanel1.Text = "Running";
			}
		}

		private void Stop(bool prompt)
		{
			if (_running == false)
			{
				return;
			}

			// Config-driven stops pass false and skip the confirmation dialog.
			if (prompt && ConfirmStop() == DialogResult.No)
			{
				return;
			}

			LogMessage("Stopping...", LOG_NORMAL);
			statusBarPanel1.Text = "Stopping...";
			if (_serverThread != null)
			{
				_server.Stop();
				_server = null;
			}

			_running = false;
			EnableStart();
			LogMessage("Stopped", LOG_NORMAL);
			statusBarPanel1.Text = "Stopped";
		}

		private void ReadConfiguration()
		{
			string configFilename = Application.ExecutablePath + ".config";
			LogMessage("Reading config file " + configFilename, LOG_NORMAL);
			try
			{
				_configLastWrite = File.GetLastWriteTime(configFilename);
				AppSettingsReader	reader = new AppSettingsReader(configFilename);
				if (reader != null)
				{
					
					IEnumerator enumerator = reader.Keys.GetEnumerator();

					while (enumerator.MoveNext())
					{
						string key = (string)enumerator.Current;
						string val = (string)reader[key];
						// Keys match without regard to case. Every key other than PortNumber or
						// LogLevel becomes a virtual directory, named by the key and pointing at
						// the value. For example, PortNumber=8080, LogLevel=requests and
						// /docs=C:\web give port 8080, level 2 and one directory.
						if (key.ToLower() == "portnumber")
						{
							// A non-numeric value throws here and falls into the catch, which
							// shows the error and closes the form.
							_portNumber = int.Parse(val);
							LogMessage("PortNumber = " + val, LOG_NORMAL);
						}
						else if (key.ToLower() == "loglevel")
						{
							if (val.ToLower() == "none")
							{
								_logLevel = LOG_NONE;
							}
							else if (val.ToLower() == "normal")
							{
								_logLevel = LOG_NORMAL;
							}
							else if (val.ToLower() == "requests")
							{
								_logLevel = LOG_REQUESTS;
							}
							else if (val.ToLower() == "all")
							{
								_logLevel = LOG_ALL;
							}
							// An unrecognised value leaves the level unchanged but is still
							// logged.
							LogMessage("LogLevel = " + val, LOG_NORMAL);
						}
						else
						{
							LogMessage("Dir = " + key + " " + val, LOG_NORMAL);
							_virtualDirectories.Add(new VirtualDirectory(key, val));
						}
					}
				}
			}
			catch (System.Exception e)
			{
				LogMessage("Exception: " + e.Message, LOG_NORMAL);
				ShowError(e.Message);
				Close();
			}
		}

		public void OnConfigFileChanged(object source, FileSystemEventArgs e)
		{
			string configFilename = Application.ExecutablePath + ".config";

			// only do something if the last write time changed
			if (File.GetLastWriteTime(configFilename) == _configLastWrite)
			{
				return;
			}
			LogMessage("Configuration file changed", LOG_NORMAL);

			// wait until we can access the file in read mode
			int retries = 0;
			AppSettingsReader reader = null;
			// Tries up to 10 opens, 100 ms apart, roughly one second in all, while the writer may
			// still hold the file. The reader only serves as a probe and is not used afterwards.
			while (reader == null && retries < 10)
			{
				try
				{
					reader = new AppSettingsReader(configFilename);
				}
				catch
				{
					retries++;
					reader = null;
					Thread.Sleep(100);
				}
			}

			// While the server is stopped nothing is reread, because the next Start reads the
			// config anyway.
			if (_server != null)
			{
				_virtualDirectories.Clear();
				ReadConfiguration();
				if (_virtualDirectories.Count == 0)
				{
					Stop(false);
					return;
				}
				else
				{
					// Only the directory list reaches the running server. A changed port number
					// takes effect once a new Server is built after a stop and start.
					_server.RefreshVirtualDirectories(_virtualDirectories);
				}
			}
		}
			
		public void LogMessage(string message, int level)
		{
			if (LogFileName == null)
			{
				return;
			}

			// Higher levels mean more detail. A message at level 2 (requests) is dropped while the
			// level is 1 (normal).
			if (level > _logLevel)
			{
				return;
			}

			// get rid of read-only attributes
			try
			{
				if (File.Exists(LogFileName))
				{
					File.SetAttributes(LogFileName, FileAttributes.Normal);
				}

				DateTime datetime	= DateTime.Now;
				// hh is a 12-hour clock with no AM/PM marker. The millisecond count is placed
				// after the seconds.
				string dt			= "[" + datetime.ToString("MM/dd/yyyy hh:mm:ss:" + datetime.Millisecond) + "] ";

				// The file is opened and closed for each message. Any failure is swallowed, so
				// logging never interrupts the server.
				StreamWriter sw		= new StreamWriter(LogFileName, true, System.Text.Encoding.UTF8);
				sw.Write(dt + message + "\r\n");
				sw.Flush();
				sw.Close();
			}
			catch {}
		}

		private void ShowError(string err)
		{
			MessageBox.Show(err, 
							_appName,
							MessageBoxButtons.OK,
							MessageBoxIcon.Error);
		}

		#region Windows Forms Designer generated code

		private System.Windows.Forms.NotifyIcon notifyIcon1;
		private System.Windows.Forms.ContextMenu contextMenu1;
		private System.Windows.Forms.MenuItem menuItemStart;
		private System.Windows.Forms.MenuItem menuItemStop;
		private System.Windows.Forms.MenuItem menuItemExit;
		private System.Windows.Forms.Button buttonStart;
		private System.Windows.Forms.Label labelStart;
		private System.Windows.Forms.Button buttonStop;
		private System.Windows.Forms.Label labelStop;
		private System.Windows.Forms.StatusBar statusBar1;
		private System.Windows.Forms.Label labelPort;
		private System.Windows.Forms.Label labelPortVal;
		private System.Windows.Forms.StatusBarPanel statusBarPanel1;
		private System.Windows.Forms.MainMenu mainMenu1;
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.MenuItem mainMenuItemFile;
		private System.Windows.Forms.MenuItem mainMenuItemStart;
		private System.Windows.Forms.MenuItem mainMenuItemStop;
		private System.Windows.Forms.MenuItem mainMenuItemExit;
		private System.Windows.Forms.MenuItem mainMenuItemHelp;
		private System.Windows.Forms.MenuItem mainMenuItemAbout;
		private System.Windows.Forms.PictureBox pictureBox1;

		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			System.Resources.ResourceManager resources = new System.Resources.ResourceManager(typeof(PWSAppForm));
			this.notifyIcon1 = new System.Windows.Forms.NotifyIcon(this.components);
			this.contextMenu1 = new System.Windows.Forms.ContextMenu();
			this.menuItemStart = new System.Windows.Forms.MenuItem();
			this.menuItemStop = new System.Windows.Forms.MenuItem();
			this.menuItemExit = new System.Windows.Forms.MenuItem();
			this.labelStart = new System.Windows.Forms.Label();
			this.labelStop = new System.Windows.Forms.Label();
			this.statusBar1 = new System.Windows.Forms.StatusBar();
			this.statusBarPanel1 = new System.Windows.Forms.StatusBarPanel();
			this.pictureBox1 = new System.Windows.Forms.PictureBox();
			this.buttonStart = new System.Windows.Forms.Button();
			this.buttonStop = new System.Windows.Forms.Button();
			this.labelPort = new System.Windows.Forms.Label();
			this.labelPortVal = new System.Windows.Forms.Label();
			this.mainMenu1 = new System.Windows.Forms.MainMenu();
			this.mainMenuItemFile = new System.Windows.Forms.MenuItem();
			this.mainMenuItemStart = new System.Windows.Forms.MenuItem();
			this.mainMenuItemStop = new System.Windows.Forms.MenuItem();
			this.mainMenuItemExit = new System.Windows.Forms.MenuItem();
			this.mainMenuItemHelp = new System.Windows.Forms.MenuItem();
			this.mainMenuItemAbout = new System.Windows.Forms.MenuItem();
			this.label1 = new System.Windows.Forms.Label();
			((System.ComponentModel.ISupportInitialize)(this.statusBarPanel1)).BeginInit();
			this.SuspendLayout();
			// 
			// notifyIcon1
			// 
			this.notifyIcon1.ContextMenu = this.contextMenu1;
			this.notifyIcon1.Icon = ((System.Drawing.Icon)(resources.GetObject("notifyIcon1.Icon")));
			this.notifyIcon1.Text = "";
			this.notifyIcon1.Visible = true;
			this.notifyIcon1.Click += new System.EventHandler(this.notifyIcon1_Click);
			// 
			// contextMenu1
			// 
			this.contextMenu1.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
																						 this.menuItemStart,
																						 this.menuItemStop,
																						 this.menuItemExit});
			// 
			// menuItemStart
			// 
			this.menuItemStart.DefaultItem = true;
			this.menuItemStart.Index = 0;
			this.menuItemStart.Text = "Start";
			this.menuItemStart.Click += new System.EventHandler(this.buttonStart_Click);
			// 
			// menuItemStop
			// 
			this.menuItemStop.Enabled = false;
			this.menuItemStop.Index = 1;
			this.menuItemStop.Text = "Stop";
			this.menuItemStop.Click += new System.EventHandler(this.buttonStop_Click);
			// 
			// menuItemExit
			// 
			this.menuItemExit.Index = 2;
			this.menuItemExit.Text = "Exit";
			this.menuItemExit.Click += new System.EventHandler(this.menuExit_Click);
			// 
			// labelStart
			// 
			this.labelStart.Location = new System.Drawing.Point(168, 88);
			this.labelStart.Name = "labelStart";
			this.labelStart.Size = new System.Drawing.Size(48, 23);
			this.labelStart.TabIndex = 2;
			this.labelStart.Text = "Start";
			this.labelStart.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// labelStop
			// 
			this.labelStop.Location = new System.Drawing.Point(168, 120);
			this.labelStop.Name = "labelStop";
			this.labelStop.Size = new System.Drawing.Size(48, 23);
			this.labelStop.TabIndex = 3;
			this.labelStop.Text = "Stop";
			this.labelStop.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// statusBar1
			// 
			this.statusBar1.Anchor = ((System.Windows.Forms.AnchorStyles)(System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right));
			this.statusBar1.Dock = System.Windows.Forms.DockStyle.None;
			this.statusBar1.Location = new System.Drawing.Point(0, 155);
			this.statusBar1.Name = "statusBar1";
			this.statusBar1.Panels.AddRange(new System.Windows.Forms.StatusBarPanel[] {
																						  this.statusBarPanel1});
			this.statusBar1.ShowPanels = true;
			this.statusBar1.Size = new System.Drawing.Size(232, 22);
			this.statusBar1.SizingGrip = false;
			this.statusBar1.TabIndex = 0;
			// 
			// statusBarPanel1
			// 
			this.statusBarPanel1.Width = 232;
			// 
			// pictureBox1
			// 
			this.pictureBox1.BackColor = System.Drawing.Color.White;
			this.pictureBox1.Image = ((System.Drawing.Image)(resources.GetObject("pictureBox1.Image")));
			this.pictureBox1.Location = new System.Drawing.Point(0, 0);
			this.pictureBox1.Name = "pictureBox1";
			this.pictureBox1.Size = new System.Drawing.Size(296, 72);
			this.pictureBox1.TabIndex = 4;
			this.pictureBox1.TabStop = false;
			// 
			// buttonStart
			// 
			this.buttonStart.Image = ((System.Drawing.Image)(resources.GetObject("buttonStart.Image")));
			this.buttonStart.Location = new System.Drawing.Point(136, 87);
			this.buttonStart.Name = "buttonStart";
			this.buttonStart.Size = new System.Drawing.Size(24, 24);
			this.buttonStart.TabIndex = 0;
			this.buttonStart.Click += new System.EventHandler(this.buttonStart_Click);
			// 
			// buttonStop
			// 
			this.buttonStop.Image = ((System.Drawing.Image)(resources.GetObject("buttonStop.Image")));
			this.buttonStop.Location = new System.Drawing.Point(136, 119);
			this.buttonStop.Name = "buttonStop";
			this.buttonStop.Size = new System.Drawing.Size(24, 24);
			this.buttonStop.TabIndex = 1;
			this.buttonStop.Click += new System.EventHandler(this.buttonStop_Click);
			// 
			// labelPort
			// 
			this.labelPort.Location = new System.Drawing.Point(8, 91);
			this.labelPort.Name = "labelPort";
			this.labelPort.Size = new System.Drawing.Size(72, 16);
			this.labelPort.TabIndex = 5;
			this.labelPort.Text = "Port Number:";
			this.labelPort.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
			// 
			// labelPortVal
			// 
			this.labelPortVal.Location = new System.Drawing.Point(80, 91);
			this.labelPortVal.Name = "labelPortVal";
			this.labelPortVal.Size = new System.Drawing.Size(40, 16);
			this.labelPortVal.TabIndex = 6;
			this.labelPortVal.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// mainMenu1
			// 
			this.mainMenu1.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
																					  this.mainMenuItemFile,
																					  this.mainMenuItemHelp});
			// 
			// mainMenuItemFile
			// 
			this.mainMenuItemFile.Index = 0;
			this.mainMenuItemFile.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
																							 this.mainMenuItemStart,
																							 this.mainMenuItemStop,
																							 this.mainMenuItemExit});
			this.mainMenuItemFile.Text = "File";
			// 
			// mainMenuItemStart
			// 
			this.mainMenuItemStart.Index = 0;
			this.mainMenuItemStart.Text = "Start";
			this.mainMenuItemStart.Click += new System.EventHandler(this.buttonStart_Click);
			// 
			// mainMenuItemStop
			// 
			this.mainMenuItemStop.Index = 1;
			this.mainMenuItemStop.Text = "Stop";
			this.mainMenuItemStop.Click += new System.EventHandler(this.buttonStop_Click);
			// 
			// mainMenuItemExit
			// 
			this.mainMenuItemExit.Index = 2;
			this.mainMenuItemExit.Text = "Exit";
			this.mainMenuItemExit.Click += new System.EventHandler(this.menuExit_Click);
			// 
			// mainMenuItemHelp
			// 
			this.mainMenuItemHelp.Index = 1;
			this.mainMenuItemHelp.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
																							 this.mainMenuItemAbout});
			this.mainMenuItemHelp.Text = "Help";
			// 
			// mainMenuItemAbout
			// 
			this.mainMenuItemAbout.Index = 0;
			this.mainMenuItemAbout.Text = "About";
			this.mainMenuItemAbout.Click += new System.EventHandler(this.mainMenuItemAbout_Click);
			// 
			// label1
			// 
			this.label1.BackColor = System.Drawing.Color.White;
			this.label1.Font = new System.Drawing.Font("Garamond", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
			this.label1.ForeColor = System.Drawing.Color.Teal;
			this.label1.Location = new System.Drawing.Point(80, 48);
			this.label1.Name = "label1";
			this.label1.Size = new System.Drawing.Size(152, 16);
			this.label1.TabIndex = 7;
			this.label1.Text = "Personal Web Server";
			// 
			// PWSAppForm
			// 
			this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
			this.ClientSize = new System.Drawing.Size(232, 177);
			this.Controls.Add(this.label1);
			this.Controls.Add(this.labelPortVal);
			this.Controls.Add(this.labelPort);
			this.Controls.Add(this.pictureBox1);
			this.Controls.Add(this.statusBar1);
			this.Controls.Add(this.labelStop);
			this.Controls.Add(this.labelStart);
			this.Controls.Add(this.buttonStart);
			this.Controls.Add(this.buttonStop);
			this.ForeColor = System.Drawing.Color.FromArgb(((System.Byte)(0)), ((System.Byte)(64)), ((System.Byte)(0)));
			this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
			this.MaximizeBox = false;
			this.Menu = this.mainMenu1;
			this.Name = "PWSAppForm";
			this.ShowInTaskbar = false;
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
			this.Text = "Personal Web Server";
			this.WindowState = System.Windows.Forms.FormWindowState.Minimized;
			((System.ComponentModel.ISupportInitialize)(this.statusBarPanel1)).EndInit();
			this.ResumeLayout(false);

		}

		private void EnableStart()
		{
			System.Resources.ResourceManager resources = new System.Resources.ResourceManager(typeof(PWSAppForm));
			// The images set by InitializeComponent, or by the previous Enable call, are disposed
			// before being replaced with fresh copies from the resources.
			buttonStart.Image.Dispose();
			buttonStop.Image.Dispose();
			Bitmap  bmp				= (Bitmap)resources.GetObject("buttonStart.Image");
			bmp.MakeTransparent();
			buttonStart.Image		= bmp;

			Bitmap	bmp1			= (Bitmap)resources.GetObject("buttonStop.Image");
			// The Stop button gets the grayed image while the server is stopped.
			bmp1					= ConvertToGray(bmp1);
			bmp1.MakeTransparent();
			buttonStop.Image		= bmp1;

			buttonStart.Enabled		= true;
			menuItemStart.Enabled	= true;
			mainMenuItemStart.Enabled = true;
			buttonStop.Enabled		= false;
			menuItemStop.Enabled	= false;
			mainMenuItemStop.Enabled = false;
			notifyIcon1.Text		= "Stopped - " + _appName;
		}

		private void EnableStop()
		{
			System.Resources.ResourceManager resources = new System.Resources.ResourceManager(typeof(PWSAppForm));
			buttonStart.Image.Dispose();
			buttonStop.Image.Dispose();
			Bitmap	bmp				= (Bitmap)resources.GetObject("buttonStart.Image");
			// The Start button gets the grayed image while the server runs.
			bmp						= ConvertToGray(bmp);
			bmp.MakeTransparent();
			buttonStart.Image		= bmp;

			Bitmap	bmp1			= (Bitmap)resources.GetObject("buttonStop.Image");
			bmp1.MakeTransparent();
			buttonStop.Image		= bmp1;

			buttonStart.Enabled		= false;
			menuItemStart.Enabled	= false;
			mainMenuItemStart.Enabled = false;
			buttonStop.Enabled		= true;
			menuItemStop.Enabled	= true;
			mainMenuItemStop.Enabled = true;
			notifyIcon1.Text		= "Running - " + _appName;
		}

		/// <summary>
		/// The colour at pixel (0,0) is taken as the background. Every pixel of another colour
		/// becomes LightGray, and matching pixels keep the new bitmap's initial colour. The source
		/// is disposed, so callers must use only the returned bitmap.
		/// </summary>
		private Bitmap ConvertToGray(Bitmap source)
		{
			Bitmap dest		   = new Bitmap(source.Width, source.Height);
			Color transparent	= source.GetPixel(0, 0);

			for (int i = 0; i < dest.Height; i++)
			{
				for (int j = 0; j < dest.Width; j++)
				{
					Color p = source.GetPixel(j, i);
					if (p != transparent)
					{
						dest.SetPixel(j, i, Color.LightGray);
					}
				}
			}
			source.Dispose();
			return dest;
		}

		public const int WM_SYSCOMMAND		= 0x0112;
		public const int SC_MINIMIZE		= 0xf020;
		public const int SC_CLOSE			= 0xF060;

		protected override void WndProc(ref Message m)
		{
			// handle the minimize box
			if (m.Msg == WM_SYSCOMMAND)
			{
				IntPtr p	= m.WParam;
				int iP		= p.ToInt32();
				// The close box hides the window just as minimize does, so the server keeps
				// running. Only the Exit menu ends the process.
				if (  (iP == SC_MINIMIZE)  ||  (iP == SC_CLOSE)  )
				{
					this.ShowInTaskbar	= false;
					this.WindowState	= FormWindowState.Minimized;
					this.Hide();
					return;
				}
			}					
			
			base.WndProc(ref m);
		}

		private DialogResult ConfirmStop()
		{
			return MessageBox.Show("Are you sure you want to stop " + _appName + "?", 
								   _appName, 
								   MessageBoxButtons.YesNo, 
								   MessageBoxIcon.Question);
		}

		private DialogResult ConfirmExit()
		{
			return MessageBox.Show("Are you sure you want to exit " + _appName + "?", 
									_appName, 
									MessageBoxButtons.YesNo, 
									MessageBoxIcon.Question);
		}

		private void buttonStop_Click(object sender, System.EventArgs e)
		{
			Stop(true);
		}

		private void buttonStart_Click(object sender, System.EventArgs e)
		{
			Start();
		}

		private void menuExit_Click(object sender, System.EventArgs e)
		{
			DialogResult result = ConfirmExit();
			if (result == DialogResult.Yes)
			{
				// The tray icon is cleared before exit so it does not linger in the notification
				// area.
				notifyIcon1.Icon			= null;
				notifyIcon1.Visible			= false;
				Application.Exit();
			}
		}

		private void notifyIcon1_Click(object sender, System.EventArgs e)
		{
			Show();
			this.WindowState = FormWindowState.Normal;
			this.ShowInTaskbar = true;
		}

		/// <summary>
		/// These values are compared with _logLevel in LogMessage. ALL is 5, so it passes every
		/// level used here.
		/// </summary>
		static int LOG_NONE		= 0;
		static int LOG_NORMAL	= 1;
		static int LOG_REQUESTS	= 2;
		static int LOG_ALL		= 5;

		#endregion

		private void mainMenuItemAbout_Click(object sender, System.EventArgs e)
		{
			About AboutForm = new About();
			AboutForm.Show();

		}
	}
}
