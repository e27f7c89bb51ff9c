/*
 * Runs a Windows Forms dialog that compares the meter's firmware version with this update's and
 * sends a chosen file to the meter. Connecting and uploading each run on a background thread, and
 * that thread only writes shared fields. A 200 ms UI timer polls the thread, moves the progress
 * bar and, once the thread has ended, turns those fields into one status message. ShowState then
 * sets which buttons are enabled. Upload is enabled only when a file has been read and the meter
 * is connected. Closing the form during an upload raises the abort flag instead of closing.
 */
using System;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Threading;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using AutoGasLib;
using GasLibVb;

namespace AutoGasApp
{
    /// <summary>
    /// Firmware updater. Connects to the analyser through CGlobal (with the connection the
    /// settings name), shows the meter's firmware version against the version this tool is for,
    /// and uploads a firmware file: the bootloader is launched first unless skipBootloader is set,
    /// then the file goes out with ReqUploadFirmware. The outcome is the code the meter's last
    /// acknowledgement gave, and the version it reports afterwards.
    /// </summary>
    public class frmFirmwareUpload : Form
    {
        private CGlobal globalMod;
        private GasSettings settings;
        private string firmwareVersion;
        private bool skipBootloader;
        /// <summary>
        /// Set only when this form opens the connection itself through Connect. FormClosing then
        /// shuts the meter down, and leaves alone a connection the caller passed in.
        /// </summary>
        private bool closeConnectionOnExit;

        // Shared with the worker thread; tmrPoll reads them on the UI thread.
        private Thread worker;
        /// <summary>
        /// Written by Load, by the connect thread and by btnUpload_Click when it finds the link
        /// lost. ShowState reads it to enable Connect and Upload.
        /// </summary>
        private bool connected;
        /// <summary>
        /// Set before the upload thread starts and cleared only by tmrPoll_Tick after the thread
        /// ends. It tells the timer which kind of thread finished, and it blocks closing while it
        /// is true.
        /// </summary>
        private bool uploading;
        private string meterVersion = "";
        /// <summary>
        /// Holds the whole file's contents and stays null until a file is read, which keeps Upload
        /// disabled until then.
        /// </summary>
        private byte[] fmBytes;
        private bool abortSignal;
        /// <summary>
        /// Passed by reference to ReqUploadFirmware so the timer can show progress while the upload
        /// runs.
        /// </summary>
        private int bytesSent;
        private GasCode uploadResult;
        /// <summary>
        /// Marks uploadResult as the bootloader's code rather than the upload's, so the timer
        /// reports the right step.
        /// </summary>
        private bool bootloaderFailed;

        private Label lblMeterVersion = new Label();
        private Label lblFile = new Label();
        private Label lblStatus = new Label();
        private Button btnConnect = new Button();
        private Button btnBrowse = new Button();
        private Button btnUpload = new Button();
        private Button btnCancel = new Button();
        private ProgressBar pbUpload = new ProgressBar();
        private System.Windows.Forms.Timer tmrPoll = new System.Windows.Forms.Timer();

        public frmFirmwareUpload(CGlobal globalModule, GasSettings gasSettings, string version, bool skipBootloader)
        {
            this.globalMod = globalModule;
            this.settings = gasSettings;
            this.firmwareVersion = version;
            this.skipBootloader = skipBootloader;

            // With no settings passed in, a fresh instance is loaded from the saved settings.
            if (this.settings == null)
            {
                this.settings = new GasSettings(false);
                this.settings.LoadSettings();
            }

            Text = "Firmware Update " + version;
            ClientSize = new Size(420, 210);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;

            lblMeterVersion.SetBounds(12, 12, 396, 40);
            lblFile.SetBounds(12, 56, 300, 40);
            lblFile.Text = "No firmware file chosen.";
            btnBrowse.SetBounds(320, 56, 88, 27);
            btnBrowse.Text = "Browse...";
            pbUpload.SetBounds(12, 100, 396, 20);
            lblStatus.SetBounds(12, 126, 396, 40);
            btnConnect.SetBounds(12, 172, 88, 27);
            btnConnect.Text = "Connect";
            btnUpload.SetBounds(226, 172, 88, 27);
            btnUpload.Text = "Upload";
            btnCancel.SetBounds(320, 172, 88, 27);
            btnCancel.Text = "Close";
            Controls.AddRange(new Control[] { lblMeterVersion, lblFile, btnBrowse, pbUpload, lblStatus, btnConnect, btnUpload, btnCancel });

            btnConnect.Click += btnConnect_Click;
            btnBrowse.Click += btnBrowse_Click;
            btnUpload.Click += btnUpload_Click;
            btnCancel.Click += btnCancel_Click;
            tmrPoll.Interval = 200;
            tmrPoll.Tick += tmrPoll_Tick;
            Load += frmFirmwareUpload_Load;
            FormClosing += frmFirmwareUpload_FormClosing;
        }

        private void frmFirmwareUpload_Load(object sender, EventArgs e)
        {
            // Reuses a device the caller already connected, reading its version on the UI thread.
            // closeConnectionOnExit stays false, so closing this form leaves that connection open.
            if (globalMod != null && globalMod.IsDeviceConnected())
            {
                connected = true;
                meterVersion = globalMod.gGasMeter.ReqInfoVersionNo();
            }
            ShowState("");
        }

        /// <summary>
        /// Enables what the state allows and shows the meter's version against this tool's.
        /// </summary>
        private void ShowState(string status)
        {
            // While a worker is alive, Connect, Browse and Upload are all disabled. The Close
            // button reads "Cancel", but its click still goes through FormClosing.
            bool busy = worker != null && worker.IsAlive;
            btnConnect.Enabled = !busy && !connected;
            btnBrowse.Enabled = !busy;
            btnUpload.Enabled = !busy && connected && fmBytes != null;
            btnCancel.Text = busy ? "Cancel" : "Close";

            if (!connected)
            {
                lblMeterVersion.Text = "Not connected. Firmware version of this update: " + firmwareVersion;
            }
            else
            {
                string verdict = "";
                float meterVer, newVer;
                // The verdict is shown only when both versions parse. For example, "V2.5" against
                // "2.6" gives 2.5 < 2.6, so "older". Equal or higher gives "up to date".
                if (ParseVersion(meterVersion, out meterVer) && ParseVersion(firmwareVersion, out newVer))
                {
                    verdict = meterVer < newVer ? " (older: update needed)" : " (up to date)";
                }
                lblMeterVersion.Text = "Meter firmware: " + meterVersion + verdict + "\r\nFirmware version of this update: " + firmwareVersion;
            }
            lblStatus.Text = status;
        }

        private static bool ParseVersion(string text, out float version)
        {
            // Null becomes empty and fails to parse, and a leading v or V is dropped. The
            // invariant culture makes "." the decimal separator whatever the locale.
            return float.TryParse((text ?? "").Trim().TrimStart('v', 'V'), NumberStyles.Float, CultureInfo.InvariantCulture, out version);
        }

        private void btnConnect_Click(object sender, EventArgs e)
        {
            if (globalMod == null)
            {
                globalMod = new CGlobal(this);
            }
            // Records that this form owns the connection, so it is shut down on exit.
            closeConnectionOnExit = true;
            worker = new Thread(ConnectThreadProcess);
            worker.IsBackground = true;
            worker.Start();
            // uploading is still false, so when the thread ends the timer reports the connect
            // result.
            tmrPoll.Enabled = true;
            ShowState("Connecting...");
        }

        private void ConnectThreadProcess()
        {
            connected = globalMod.EstablishConnection(settings, false, false);
            if (connected)
            {
                meterVersion = globalMod.gGasMeter.ReqInfoVersionNo();
            }
        }

        private void btnBrowse_Click(object sender, EventArgs e)
        {
            using (OpenFileDialog dlg = new OpenFileDialog())
            {
                dlg.Filter = "Firmware Files|*.bin;*.hex|All Files|*.*";
                if (dlg.ShowDialog() != DialogResult.OK)
                    return;
                try
                {
                    fmBytes = File.ReadAllBytes(dlg.FileName);
                }
                catch (Exception ex)
                {
                    // On a read failure the previous file and its label stay as they were.
                    Misc.DisplayErrorMsg("Could not read the firmware file.", ex);
                    return;
                }
                lblFile.Text = Path.GetFileName(dlg.FileName) + " (" + fmBytes.Length + " bytes)";
            }
            ShowState("");
        }

        private void btnUpload_Click(object sender, EventArgs e)
        {
            // Checks the live link before uploading. If it is gone, clearing connected disables
            // Upload until a reconnect.
            if (!globalMod.IsDeviceConnected())
            {
                connected = false;
                ShowState("The meter is not connected.");
                return;
            }
            if (Misc.MsgBox("Upload " + lblFile.Text + " to the meter?", MsgBoxStyle.YesNo | MsgBoxStyle.Question) != MsgBoxResult.Yes)
                return;

            // These resets must happen before the thread starts, or the timer could read the
            // previous run's result or byte count.
            abortSignal = false;
            bytesSent = 0;
            bootloaderFailed = false;
            uploading = true;
            // The bar counts bytes, and a zero-byte file still gets a maximum of 1.
            pbUpload.Maximum = Math.Max(fmBytes.Length, 1);
            pbUpload.Value = 0;
            worker = new Thread(UploadThreadProcess);
            worker.IsBackground = true;
            worker.Start();
            tmrPoll.Enabled = true;
            ShowState("Uploading...");
        }

        private void UploadThreadProcess()
        {
            CGasMeter meter = globalMod.gGasMeter;
            if (!skipBootloader)
            {
                // If the bootloader does not start, the file is not sent, and its code stays in
                // uploadResult for the status message.
                uploadResult = meter.ReqLaunchBootloader();
                if (uploadResult != GasCode.Success)
                {
                    bootloaderFailed = true;
                    return;
                }
            }
            // The key goes out in clear in the opening request; the meter undoes it on each chunk.
            byte xorbyte = (byte)new Random().Next(1, 256);
            // abortSignal is passed by reference so that FormClosing setting it can reach the
            // running upload.
            uploadResult = meter.ReqUploadFirmware(ref fmBytes, xorbyte, ref abortSignal, ref bytesSent);
            if (uploadResult == GasCode.Success)
            {
                // Reads the version again so the success message shows what the meter now reports.
                meterVersion = meter.ReqInfoVersionNo();
            }
        }

        private void tmrPoll_Tick(object sender, EventArgs e)
        {
            // Clamped because ProgressBar throws when Value exceeds Maximum.
            pbUpload.Value = Math.Min(bytesSent, pbUpload.Maximum);
            if (worker != null && worker.IsAlive)
            {
                if (bytesSent > 0)
                    lblStatus.Text = "Uploading... " + bytesSent + " of " + fmBytes.Length + " bytes";
                return;
            }
            // The worker has finished, so polling stops and the outcome is reported once.
            tmrPoll.Enabled = false;

            string status;
            if (!uploading)
            {
                status = connected ? "Connected." : "Could not connect to the meter.";
            }
            else if (bootloaderFailed)
            {
                status = "The meter did not start its bootloader (" + uploadResult + ").";
            }
            else if (uploadResult == GasCode.Success)
            {
                status = "Firmware uploaded: the meter acknowledged all " + fmBytes.Length + " bytes. It now reports version " + meterVersion + ".";
            }
            else if (abortSignal)
            {
                status = "Upload cancelled after " + bytesSent + " bytes.";
            }
            else
            {
                status = "Upload failed (" + uploadResult + ") after " + bytesSent + " of " + fmBytes.Length + " bytes.";
            }
            // Clearing this lets the next close request go through.
            uploading = false;
            ShowState(status);
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            // During an upload FormClosing cancels this close and raises the abort flag instead.
            Close();
        }

        /// <summary>
        /// A running upload is told to stop (the meter acknowledges the stop) before the form can
        /// close. The connection is closed only when this form opened it.
        /// </summary>
        private void frmFirmwareUpload_FormClosing(object sender, FormClosingEventArgs e)
        {
            if (uploading)
            {
                abortSignal = true;
                // The form stays open until the timer sees the upload thread end and clears
                // uploading. Only then does closing work.
                e.Cancel = true;
                lblStatus.Text = "Stopping...";
                return;
            }
            if (closeConnectionOnExit && globalMod != null)
            {
                globalMod.ShutdownGasMeter();
            }
        }
    }
}
