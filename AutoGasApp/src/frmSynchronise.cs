/*
 * Runs the copy from meter to database on a BackgroundWorker so the dialog stays responsive. Shown
 * checks the connection, pauses the meter's background polling and starts the worker. DoWork talks
 * to the meter and the database off the UI thread and leaves its outcome in resultText.
 * ProgressChanged and RunWorkerCompleted run back on the UI thread: they update the bar and label,
 * resume polling, report the outcome and close the dialog. Cancel and closing the window only
 * request a stop, and the dialog closes once the worker has finished.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using Microsoft.VisualBasic;

using AutoGasLib;
using GasLibVb;

namespace AutoGasApp
{
    /// <summary>
    /// Copies the tests stored on the meter into the test database: it asks the meter for its test
    /// count, uploads tests 1 to count one by one and writes each as a new record, and once all are
    /// copied deletes them from the meter so they are not copied twice. Cancel or a failed upload
    /// stops the copy and leaves the meter's tests in place. The meter's background polling is
    /// paused meanwhile.
    /// </summary>
    public class frmSynchronise : Form
    {
        private CGlobal globalMod;
        private CGasMeter gasMeter;
        private CGasDB database;

        private BackgroundWorker worker;
        private ProgressBar pbProgress;
        private Label lblStatus;
        private Button btnCancel;
        /// <summary>
        /// Set by DoWork on each path that returns normally and read only in RunWorkerCompleted
        /// after the worker has ended; if DoWork throws, the error text replaces it.
        /// </summary>
        private string resultText;

        public frmSynchronise(CGlobal globalMod, CGasMeter gasMeter, CGasDB database)
        {
            this.globalMod = globalMod;
            this.gasMeter = gasMeter;
            this.database = database;
            InitializeComponent();
        }

        private void frmSynchronise_Shown(object sender, EventArgs e)
        {
            if (gasMeter == null || database == null || globalMod == null || !globalMod.IsDeviceConnected())
            {
                Misc.MsgBox("Please connect the gas analyser first.", MsgBoxStyle.Exclamation);
                this.Close();
                return;
            }
            // Polling is paused before the worker's first meter request and resumed in
            // RunWorkerCompleted; the early-close path above never pauses it, so it has nothing to
            // resume.
            gasMeter.HaltBackgroundProcess = true;
            worker.RunWorkerAsync();
        }

        private void worker_DoWork(object sender, DoWorkEventArgs e)
        {
            int count = gasMeter.ReqUploadTestCount();
            if (count < 0)
            {
                resultText = "Could not read the number of tests stored on the device.";
                return;
            }
            // Tests are numbered from 1, so for a count of 0 the loop is skipped and the result
            // reads "0 tests copied".
            for (int i = 1; i <= count; i++)
            {
                // Cancellation is checked only here, before each upload, so a test already being
                // copied is finished and saved first.
                if (worker.CancellationPending)
                {
                    resultText = (i - 1) + " of " + count + " tests copied. The tests remain on the device.";
                    return;
                }
                // Percent done before this test, by integer division: with a count of 4, test 3
                // reports 100 * 2 / 4 = 50. count is at least 1 inside the loop, so the division
                // is safe.
                worker.ReportProgress(100 * (i - 1) / count, "Copying test " + i + " of " + count + "...");

                GasTestType test = new GasTestType();
                if (gasMeter.ReqUploadTest(ref test, i) != GasCode.Success)
                {
                    resultText = "Could not copy test " + i + " of " + count + " from the device.";
                    return;
                }
                if (database.WriteRecord(test) <= 0)
                {
                    resultText = "Could not save test " + i + " of " + count + " to the database.";
                    return;
                }
            }
            worker.ReportProgress(100, "Deleting the copied tests from the device...");
            // Reached only after every test was saved; with no tests, no delete request is sent.
            if (count > 0 && gasMeter.ReqDeleteAllTests() != GasCode.Success)
            {
                resultText = count + " tests copied, but they could not be deleted from the device.";
                return;
            }
            resultText = count + " tests copied from the device.";
        }

        private void worker_ProgressChanged(object sender, ProgressChangedEventArgs e)
        {
            pbProgress.Value = e.ProgressPercentage;
            lblStatus.Text = (string)e.UserState;
        }

        private void worker_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            gasMeter.HaltBackgroundProcess = false;
            // e.Error holds an exception thrown in DoWork; its message replaces whatever
            // resultText held.
            if (e.Error != null)
                resultText = "Synchronisation failed: " + e.Error.Message;
            lblStatus.Text = resultText;
            Misc.MsgBox(resultText, MsgBoxStyle.Information);
            this.Close();
        }

        /// <summary>
        /// While the worker runs, Cancel only requests a stop and is disabled against repeats;
        /// RunWorkerCompleted then closes the dialog.
        /// </summary>
        private void btnCancel_Click(object sender, EventArgs e)
        {
            if (worker.IsBusy)
            {
                worker.CancelAsync();
                btnCancel.Enabled = false;
            }
            else
            {
                this.Close();
            }
        }

        /// <summary>
        /// The dialog stays open until the copy has stopped; closing asks it to stop.
        /// </summary>
        private void frmSynchronise_FormClosing(object sender, FormClosingEventArgs e)
        {
            if (worker.IsBusy)
            {
                worker.CancelAsync();
                btnCancel.Enabled = false;
                e.Cancel = true;
            }
        }

        private void InitializeComponent()
        {
            lblStatus = new Label() { Text = "Reading the tests stored on the device...", Location = new Point(12, 15), Size = new Size(360, 20) };
            pbProgress = new ProgressBar() { Location = new Point(12, 40), Size = new Size(360, 23), Minimum = 0, Maximum = 100 };
            btnCancel = new Button() { Text = "Cancel", Location = new Point(297, 75), Size = new Size(75, 25) };
            btnCancel.Click += btnCancel_Click;

            worker = new BackgroundWorker() { WorkerReportsProgress = true, WorkerSupportsCancellation = true };
            worker.DoWork += worker_DoWork;
            worker.ProgressChanged += worker_ProgressChanged;
            worker.RunWorkerCompleted += worker_RunWorkerCompleted;

            this.Controls.AddRange(new Control[] { lblStatus, pbProgress, btnCancel });
            this.ClientSize = new Size(384, 112);
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.ControlBox = false;
            this.ShowInTaskbar = false;
            this.StartPosition = FormStartPosition.CenterParent;
            this.Text = "Synchronise";
            this.Shown += frmSynchronise_Shown;
            this.FormClosing += frmSynchronise_FormClosing;
        }
    }
}
