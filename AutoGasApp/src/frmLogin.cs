/*
 * Runs a connection dialog whose worker thread writes only isConnecting and isConnected. A 100 ms
 * timer reads both flags: on isConnected it closes with DialogResult.OK, and when the worker ended
 * without connecting it calls CancelLogin. The chosen channel is saved to the settings before each
 * attempt. gIsOffline is cleared when connecting starts and set again on cancel, on Offline or on
 * an unchosen close.
 */
using System;
using System.Drawing;
using System.IO.Ports;
using System.Threading;
using System.Windows.Forms;
using Microsoft.VisualBasic;

using AutoGasLib;

namespace AutoGasApp
{
    /// <summary>
    /// Connection dialog: the user picks the serial port or the WiFi address of the analyser and
    /// connects through CGlobal.EstablishConnection on a worker thread, as the connection page
    /// does; a timer polls the worker and closes the dialog once a device answers. Settings null
    /// means the saved settings are loaded; isCombo is handed on to EstablishConnection. Closing
    /// without having chosen to connect leaves the session offline.
    /// </summary>
    public class frmLogin : Form
    {
        private CGlobal globalMod;
        private GasSettings settings;
        private bool isCombo;

        /// <summary>
        /// Set once the user chooses to connect or to go offline.
        /// </summary>
        private bool enableExit;
        private Thread loginThread;
        private bool isCancelled;
        private bool isConnecting;
        private bool isConnected;

        private RadioButton rbRS232;
        private RadioButton rbWiFi;
        private ComboBox cbPort;
        private TextBox txtIPAddr;
        private Label lblStatus;
        private Button btnConnect;
        private System.Windows.Forms.Timer tmrRefresh;

        public frmLogin(CGlobal globalMod, GasSettings settings, bool isCombo)
        {
            this.globalMod = globalMod;
            this.settings = settings;
            this.isCombo = isCombo;
            if (this.settings == null)
            {
                this.settings = new GasSettings(false);
                this.settings.LoadSettings();
            }
            InitializeComponent();

            foreach (string port in SerialPort.GetPortNames())
                cbPort.Items.Add(port);
            // The saved port and address prefill the controls. WiFi is selected only when the
            // saved channel is WIFI, and serial otherwise.
            cbPort.Text = this.settings.rs232Port;
            txtIPAddr.Text = this.settings.ipaddr;
            rbWiFi.Checked = (this.settings.connectionType == Channels.WIFI);
            rbRS232.Checked = !rbWiFi.Checked;
        }

        /// <summary>
        /// While connecting the button cancels; otherwise it stores the chosen channel and starts
        /// the worker.
        /// </summary>
        private void btnConnect_Click(object sender, EventArgs e)
        {
            // While a connect attempt runs, the same button acts as Cancel.
            if (isConnecting)
            {
                CancelLogin();
                return;
            }

            if (rbWiFi.Checked)
            {
                settings.connectionType = Channels.WIFI;
                settings.ipaddr = txtIPAddr.Text.Trim();
                // The TCP port here, like the baud rate below, is fixed and overwrites the stored
                // value on every connect.
                settings.tcpsocket = "3017";
            }
            else
            {
                settings.connectionType = Channels.RS232;
                settings.rs232Port = cbPort.Text.Trim();
                settings.comPortBaudrate = 115200;
            }
            // Saved before connecting, so the chosen channel persists even if the connection
            // fails.
            settings.SaveSettings();

            globalMod.gIsOffline = false;
            enableExit = true;
            isCancelled = false;
            // Set here before the thread starts, because a timer tick that saw isConnecting false
            // without isConnected would cancel at once.
            isConnecting = true;
            isConnected = false;
            lblStatus.Text = "Connecting...";
            btnConnect.Text = "Cancel";

            loginThread = new Thread(LoginThreadProcess);
            loginThread.IsBackground = true;
            loginThread.Start();
            tmrRefresh.Enabled = true;
        }

        private void LoginThreadProcess()
        {
            isConnecting = true;
            // isConnected is written before isConnecting is cleared, and the timer checks
            // isConnected first, so a success is never taken for a failure.
            isConnected = globalMod.EstablishConnection(settings, isCancelled, isCombo);
            isConnecting = false;
        }

        /// <summary>
        /// Closes whatever the worker opened, stops it and leaves the session offline.
        /// </summary>
        private void CancelLogin()
        {
            isCancelled = true;
            globalMod.gIsOffline = true;
            tmrRefresh.Enabled = false;
            if (loginThread != null)
            {
                // The meter is closed before the thread is aborted, and failures from either step
                // are ignored.
                if (globalMod.gGasMeter != null)
                {
                    try
                    {
                        globalMod.gGasMeter.Close();
                    }
                    catch
                    {
                    }
                }
                try
                {
                    loginThread.Abort();
                }
                catch
                {
                }
            }
            isConnecting = false;
            btnConnect.Text = "Connect";
            lblStatus.Text = "Not connected";
        }

        private void tmrRefresh_Tick(object sender, EventArgs e)
        {
            // Closing with OK requires a connection. A worker that ended without one leads to
            // CancelLogin, which resets the button and marks the session offline.
            if (isConnected)
            {
                tmrRefresh.Enabled = false;
                this.DialogResult = DialogResult.OK;
                this.Close();
            }
            else if (!isConnecting)
            {
                CancelLogin();
            }
        }

        private void btnOffline_Click(object sender, EventArgs e)
        {
            enableExit = true;
            if (isConnecting)
                CancelLogin();
            // Offline is set whether or not an attempt was running.
            globalMod.gIsOffline = true;
            this.Close();
        }

        /// <summary>
        /// Closing without having chosen to connect or go offline leaves the session marked
        /// offline.
        /// </summary>
        private void frmLogin_FormClosing(object sender, FormClosingEventArgs e)
        {
            // enableExit is still false when the dialog is closed without Connect or Offline
            // having been pressed.
            if (enableExit == false)
            {
                globalMod.gIsOffline = true;
            }
        }

        /// <summary>
        /// The timer is created disabled and runs only once Connect starts a worker.
        /// </summary>
        private void InitializeComponent()
        {
            rbRS232 = new RadioButton() { Text = "Serial port:", Location = new Point(12, 14), AutoSize = true };
            rbWiFi = new RadioButton() { Text = "WiFi (IP address):", Location = new Point(12, 44), AutoSize = true };
            cbPort = new ComboBox() { Location = new Point(140, 12), Size = new Size(150, 21) };
            txtIPAddr = new TextBox() { Location = new Point(140, 42), Size = new Size(150, 20) };
            lblStatus = new Label() { Text = "Not connected", Location = new Point(12, 78), Size = new Size(280, 20) };
            btnConnect = new Button() { Text = "Connect", Location = new Point(134, 106), Size = new Size(75, 25) };
            Button btnOffline = new Button() { Text = "Offline", Location = new Point(215, 106), Size = new Size(75, 25) };
            tmrRefresh = new System.Windows.Forms.Timer() { Interval = 100 };

            btnConnect.Click += btnConnect_Click;
            btnOffline.Click += btnOffline_Click;
            tmrRefresh.Tick += tmrRefresh_Tick;

            this.Controls.AddRange(new Control[] { rbRS232, cbPort, rbWiFi, txtIPAddr, lblStatus, btnConnect, btnOffline });
            this.AcceptButton = btnConnect;
            this.ClientSize = new Size(304, 143);
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.StartPosition = FormStartPosition.CenterScreen;
            this.Text = "Connect to " + Config.GetApplicationName();
            this.FormClosing += frmLogin_FormClosing;
        }
    }
}
