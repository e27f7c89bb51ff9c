/*
 * Runs the upload of a compiled emissions database to a connected meter from a small dialog.
 * Connecting and uploading each run on a background thread started by a button handler. A 200 ms
 * UI timer watches that thread, copies bytesSent onto the progress bar and, once the thread has
 * ended, turns the shared fields into a status line. ShowState is the one place that enables
 * buttons and writes the labels, judging busy from whether the worker thread is alive. Closing is
 * held back while an upload runs, and a connection this dialog opened is shut down on close.
 */
using System;
using System.Drawing;
using System.IO;
using System.Threading;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using AutoGasLib;
using EmissionsDb;
using GasLibVb;

namespace AutoGasApp
{
    /// <summary>
    /// Emissions database updater. Connects to the analyser through CGlobal (with the connection
    /// the settings name), compiles the emissions database text file to the meter's binary format
    /// with EmissionsDatabase.CompileToBinary and uploads it with ReqUploadDatabase. The outcome is
    /// the code the meter's last acknowledgement gave.
    /// </summary>
    public class frmDatabaseUpdater : Form
    {
        /// <summary>
        /// Either passed in by the caller or created on Connect; while it is null, Load treats the
        /// meter as not connected.
        /// </summary>
        private CGlobal globalMod;
        private GasSettings settings;
        private string dbVersion;
        /// <summary>
        /// Set only by btnConnect_Click, so a connection the caller already had open is left
        /// running when the dialog closes.
        /// </summary>
        private bool closeConnectionOnExit;
        /// <summary>
        /// Null means no database is chosen, which keeps Upload disabled.
        /// </summary>
        private string sourceFile;

        // Shared with the worker thread; tmrPoll reads them on the UI thread.
        private Thread worker;
        private bool connected;
        private string serialNo = "";
        /// <summary>
        /// Tells tmrPoll_Tick whether the finished worker was an upload or a connect, and makes
        /// FormClosing refuse to close; tmrPoll_Tick clears it once the upload thread has ended.
        /// </summary>
        private bool uploading;
        private byte[] dbBytes;
        /// <summary>
        /// Passed by ref into ReqUploadDatabase together with bytesSent, so the callee works on
        /// these fields themselves: FormClosing raising abortSignal reaches the running upload, and
        /// bytesSent changes as the callee writes it.
        /// </summary>
        private bool abortSignal;
        private int bytesSent;
        private GasCode uploadResult;

        private Label lblDevice = new Label();
        private Label lblFile = new Label();
        private Label lblStatus = new Label();
        private Button btnConnect = new Button();
        private Button btnBrowse = new Button();
        private Button btnUpload = new Button();
        private Button btnCancel = new Button();
        private ProgressBar pbUpload = new ProgressBar();
        private System.Windows.Forms.Timer tmrPoll = new System.Windows.Forms.Timer();

        public frmDatabaseUpdater(CGlobal globalModule, GasSettings gasSettings, string version)
        {
            this.globalMod = globalModule;
            this.settings = gasSettings;
            this.dbVersion = version;

            // Without settings from the caller, settings are loaded fresh so EstablishConnection
            // has something to use.
            if (this.settings == null)
            {
                this.settings = new GasSettings(false);
                this.settings.LoadSettings();
            }

            // Preselects EmissionDb.dat from the application root when it exists; otherwise the
            // user must browse for a file.
            sourceFile = Misc.ApplicationRootPath() + "EmissionDb.dat";
            if (!File.Exists(sourceFile))
                sourceFile = null;

            Text = "Emissions Database Update (version " + version + ")";
            ClientSize = new Size(420, 210);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;

            lblDevice.SetBounds(12, 12, 396, 40);
            lblFile.SetBounds(12, 56, 300, 40);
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
            Controls.AddRange(new Control[] { lblDevice, lblFile, btnBrowse, pbUpload, lblStatus, btnConnect, btnUpload, btnCancel });

            btnConnect.Click += btnConnect_Click;
            btnBrowse.Click += btnBrowse_Click;
            btnUpload.Click += btnUpload_Click;
            btnCancel.Click += btnCancel_Click;
            tmrPoll.Interval = 200;
            tmrPoll.Tick += tmrPoll_Tick;
            Load += frmDatabaseUpdater_Load;
            FormClosing += frmDatabaseUpdater_FormClosing;
        }

        private void frmDatabaseUpdater_Load(object sender, EventArgs e)
        {
            // A meter the caller already connected is reused, and closeConnectionOnExit stays
            // false for it.
            connected = globalMod != null && globalMod.IsDeviceConnected();
            if (connected)
                serialNo = globalMod.gGasMeter.DeviceSerialNo;
            ShowState("");
        }

        private void ShowState(string status)
        {
            // Busy means a connect or upload thread is still running; Connect, Browse and Upload
            // are all disabled until it ends, so a second worker cannot be started over the first.
            bool busy = worker != null && worker.IsAlive;
            btnConnect.Enabled = !busy && !connected;
            btnBrowse.Enabled = !busy;
            btnUpload.Enabled = !busy && connected && sourceFile != null;
            btnCancel.Text = busy ? "Cancel" : "Close";
            lblDevice.Text = connected ? "Connected to meter " + serialNo + "." : "Not connected.";
            lblFile.Text = sourceFile == null ? "No emissions database chosen." : "Database: " + Path.GetFileName(sourceFile);
            lblStatus.Text = status;
        }

        private void btnConnect_Click(object sender, EventArgs e)
        {
            if (globalMod == null)
            {
                // A CGlobal built here belongs to this dialog, which is why closeConnectionOnExit
                // is set next.
                globalMod = new CGlobal(this);
            }
            closeConnectionOnExit = true;
            worker = new Thread(ConnectThreadProcess);
            worker.IsBackground = true;
            worker.Start();
            // The timer, not the thread, reports the outcome: it notices when the thread ends and
            // calls ShowState on the UI thread.
            tmrPoll.Enabled = true;
            ShowState("Connecting...");
        }

        private void ConnectThreadProcess()
        {
            connected = globalMod.EstablishConnection(settings, false, false);
            if (connected)
                serialNo = globalMod.gGasMeter.DeviceSerialNo;
        }

        private void btnBrowse_Click(object sender, EventArgs e)
        {
            using (OpenFileDialog dlg = new OpenFileDialog())
            {
                dlg.Filter = "Emissions Database|*.dat;*.csv;*.txt|All Files|*.*";
                if (dlg.ShowDialog() != DialogResult.OK)
                    return;
                sourceFile = dlg.FileName;
            }
            ShowState("");
        }

        /// <summary>
        /// Compiles the text database to a binary file beside the temporary files and reads it
        /// back for the upload.
        /// </summary>
        private void btnUpload_Click(object sender, EventArgs e)
        {
            // The link is checked again on click, because the meter may have gone away since
            // Connect enabled this button.
            if (!globalMod.IsDeviceConnected())
            {
                connected = false;
                ShowState("The meter is not connected.");
                return;
            }

            // The compiled file goes to the temp folder under a fixed name, so each upload
            // overwrites the previous one.
            string binFile = Path.Combine(Path.GetTempPath(), "EmissionDb.bin");
            try
            {
                if (!EmissionsDatabase.CompileToBinary(binFile, sourceFile, 0))
                {
                    ShowState("Could not compile " + Path.GetFileName(sourceFile) + ".");
                    return;
                }
                dbBytes = File.ReadAllBytes(binFile);
            }
            catch (Exception ex)
            {
                // Any exception from compiling or reading back ends the click here with nothing
                // sent.
                Misc.DisplayErrorMsg("Could not compile the emissions database.", ex);
                return;
            }

            // The byte count offered for confirmation is the size of the compiled binary, not of
            // the text source.
            if (Misc.MsgBox("Upload the compiled database (" + dbBytes.Length + " bytes) to the meter?", MsgBoxStyle.YesNo | MsgBoxStyle.Question) != MsgBoxResult.Yes)
                return;

            // These are reset before the thread starts so the timer neither shows the previous
            // upload's count nor treats a stale abort as this one's.
            abortSignal = false;
            bytesSent = 0;
            uploading = true;
            // Math.Max keeps the bar's maximum at least 1, so a 0-byte compile still gives a valid
            // range.
            pbUpload.Maximum = Math.Max(dbBytes.Length, 1);
            pbUpload.Value = 0;
            worker = new Thread(UploadThreadProcess);
            worker.IsBackground = true;
            worker.Start();
            tmrPoll.Enabled = true;
            ShowState("Uploading...");
        }

        private void UploadThreadProcess()
        {
            // The key goes out in clear in the opening request; the meter undoes it on each chunk.
            byte xorbyte = (byte)new Random().Next(1, 256);
            // Blocks this thread until the meter call returns; tmrPoll_Tick reads uploadResult
            // only after IsAlive has turned false.
            uploadResult = globalMod.gGasMeter.ReqUploadDatabase(ref dbBytes, xorbyte, ref abortSignal, ref bytesSent);
        }

        private void tmrPoll_Tick(object sender, EventArgs e)
        {
            // Clamped to Maximum, because ProgressBar rejects a Value above it: a bytesSent of
            // 5000 on a 4096 maximum shows 4096.
            pbUpload.Value = Math.Min(bytesSent, pbUpload.Maximum);
            if (worker != null && worker.IsAlive)
            {
                // The byte count appears only once the first bytes are out; until then the status
                // stays "Uploading...".
                if (bytesSent > 0)
                    lblStatus.Text = "Uploading... " + bytesSent + " of " + dbBytes.Length + " bytes";
                return;
            }
            tmrPoll.Enabled = false;

            string status;
            // The cases are checked in order: a finished connect, then success, then a cancel. An
            // upload that succeeded despite a late abort request therefore still reports success.
            if (!uploading)
                status = connected ? "Connected." : "Could not connect to the meter.";
            else if (uploadResult == GasCode.Success)
                status = "Database uploaded: the meter acknowledged all " + dbBytes.Length + " bytes.";
            else if (abortSignal)
                status = "Upload cancelled after " + bytesSent + " bytes.";
            else
                status = "Upload failed (" + uploadResult + ") after " + bytesSent + " of " + dbBytes.Length + " bytes.";
            // Clearing this lets the next Close go through; the dialog does not close itself after
            // a stopped upload.
            uploading = false;
            ShowState(status);
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            Close();
        }

        /// <summary>
        /// A running upload is told to stop (the meter acknowledges the stop) before the form can
        /// close. The connection is closed only when this form opened it.
        /// </summary>
        private void frmDatabaseUpdater_FormClosing(object sender, FormClosingEventArgs e)
        {
            if (uploading)
            {
                // Only the flag is raised here. The close is refused, and the user closes again
                // once tmrPoll_Tick has reported the end of the upload. A connect still in
                // progress does not hold the form open.
                abortSignal = true;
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
