/*
 * The form either reuses a connection the caller already holds or opens its own on a background
 * thread, which a 200 ms timer polls until it ends. Only then are the controls refreshed and the
 * meter's settings read. Every meter control is enabled only while connected. Set writes the three
 * combo choices and reads them back. The FFT timer polls every 500 ms, skips ticks without new
 * data, and hands the last found frequency to the next FreqBlock search. Closing stops the FFT
 * timer and shuts the meter down only if this form made the connection.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Threading;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using AutoGasLib;
using GasLibVb;

namespace AutoGasApp
{
    /// <summary>
    /// Engine speed tool. Reads and sets the meter's RPM channel, cylinders and stroke, runs the
    /// RPM calibration, and shows the meter's FFT results: the initial spectrum once, the current
    /// spectrum every half second while running. Each current spectrum's peaks also go through
    /// FreqBlock, which estimates the rpm on the PC from the same peaks, shown beside the meter's.
    /// </summary>
    public class frmRpmTest : Form
    {
        // FreqBlock only weighs peaks within this engine speed range.
        private const float RPM_MIN = 300;
        private const float RPM_MAX = 8000;

        private CGlobal globalMod;
        private GasSettings settings;
        private bool closeConnectionOnExit;

        // Shared with the connect thread; tmrConnect reads them on the UI thread.
        private Thread worker;
        private bool connected;
        private string serialNo = "";

        /// <summary>
        /// One object, filled in place by both the initial and the current FFT requests.
        /// </summary>
        private RpmFreqData freqData = new RpmFreqData();
        /// <summary>
        /// The frequency FreqBlock found on the previous tick, handed to the next search; reset to
        /// 0 on each start.
        /// </summary>
        private double lastFreq;

        private Label lblDevice = new Label();
        private Button btnConnect = new Button();
        private ComboBox cbChannel = new ComboBox();
        private ComboBox cbCylinders = new ComboBox();
        private ComboBox cbStroke = new ComboBox();
        private Button btnRead = new Button();
        private Button btnSet = new Button();
        private Button btnCalibrate = new Button();
        private Button btnInitialFft = new Button();
        private Button btnFft = new Button();
        private Label lblRpm = new Label();
        private ListBox lbPeaks = new ListBox();
        private System.Windows.Forms.Timer tmrConnect = new System.Windows.Forms.Timer();
        private System.Windows.Forms.Timer tmrFft = new System.Windows.Forms.Timer();

        public frmRpmTest(CGlobal globalModule, GasSettings gasSettings)
        {
            this.globalMod = globalModule;
            this.settings = gasSettings;

            // With no settings given, freshly loaded ones are used, among other places by the
            // connect thread.
            if (this.settings == null)
            {
                this.settings = new GasSettings(false);
                this.settings.LoadSettings();
            }

            Text = "Engine Speed Test";
            ClientSize = new Size(460, 420);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;

            lblDevice.SetBounds(12, 12, 340, 27);
            btnConnect.SetBounds(360, 12, 88, 27);
            btnConnect.Text = "Connect";

            string[] names = { "Channel", "Cylinders", "Stroke" };
            ComboBox[] combos = { cbChannel, cbCylinders, cbStroke };
            // Rows are 30 pixels apart: labels at y 50, 80, 110, combos at 48, 78, 108.
            for (int i = 0; i < combos.Length; i++)
            {
                Label l = new Label();
                l.SetBounds(12, 50 + i * 30, 80, 24);
                l.Text = names[i];
                combos[i].SetBounds(100, 48 + i * 30, 200, 24);
                combos[i].DropDownStyle = ComboBoxStyle.DropDownList;
                Controls.Add(l);
                Controls.Add(combos[i]);
            }
            // Unknown values are left out of the lists, so they can't be chosen and sent to the
            // meter.
            foreach (GTRpmType t in Enum.GetValues(typeof(GTRpmType)))
                if (t != GTRpmType.Unknown) cbChannel.Items.Add(t);
            foreach (GTEngineType t in Enum.GetValues(typeof(GTEngineType)))
                if (t != GTEngineType.UNKNOWN) cbCylinders.Items.Add(t);
            foreach (GTEngineStroke t in Enum.GetValues(typeof(GTEngineStroke)))
                cbStroke.Items.Add(t);

            btnRead.SetBounds(310, 48, 88, 27);
            btnRead.Text = "Read";
            btnSet.SetBounds(310, 78, 88, 27);
            btnSet.Text = "Set";
            btnCalibrate.SetBounds(12, 142, 100, 27);
            btnCalibrate.Text = "Calibrate";
            btnInitialFft.SetBounds(120, 142, 120, 27);
            btnInitialFft.Text = "Initial FFT Test";
            btnFft.SetBounds(248, 142, 120, 27);
            btnFft.Text = "Start FFT Test";
            lblRpm.SetBounds(12, 178, 436, 40);
            lbPeaks.SetBounds(12, 222, 436, 186);
            Controls.AddRange(new Control[] { lblDevice, btnConnect, btnRead, btnSet, btnCalibrate, btnInitialFft, btnFft, lblRpm, lbPeaks });

            btnConnect.Click += btnConnect_Click;
            btnRead.Click += btnRead_Click;
            btnSet.Click += btnSet_Click;
            btnCalibrate.Click += btnCalibrate_Click;
            btnInitialFft.Click += btnInitialFft_Click;
            btnFft.Click += btnFft_Click;
            tmrConnect.Interval = 200;
            tmrConnect.Tick += tmrConnect_Tick;
            tmrFft.Interval = 500;
            tmrFft.Tick += tmrFft_Tick;
            Load += frmRpmTest_Load;
            FormClosing += frmRpmTest_FormClosing;
        }

        private void frmRpmTest_Load(object sender, EventArgs e)
        {
            // A connection the caller already made is reused; closeConnectionOnExit stays false,
            // so closing leaves it open.
            connected = globalMod != null && globalMod.IsDeviceConnected();
            if (connected)
                serialNo = globalMod.gGasMeter.DeviceSerialNo;
            ShowState();
            if (connected)
                ReadSettings();
        }

        private void ShowState()
        {
            // While the connect thread runs, the Connect button is disabled, so a second thread
            // can't be started from it.
            bool busy = worker != null && worker.IsAlive;
            btnConnect.Enabled = !busy && !connected;
            foreach (Control c in new Control[] { cbChannel, cbCylinders, cbStroke, btnRead, btnSet, btnCalibrate, btnInitialFft, btnFft })
                c.Enabled = connected;
            if (busy)
                lblDevice.Text = "Connecting...";
            else
                lblDevice.Text = connected ? "Connected to meter " + serialNo + "." : "Not connected.";
        }

        private void btnConnect_Click(object sender, EventArgs e)
        {
            if (globalMod == null)
            {
                globalMod = new CGlobal(this);
            }
            // Set before the attempt, so even a failed connection is shut down on close.
            closeConnectionOnExit = true;
            worker = new Thread(ConnectThreadProcess);
            worker.IsBackground = true;
            worker.Start();
            tmrConnect.Enabled = true;
            ShowState();
        }

        private void ConnectThreadProcess()
        {
            // Runs on the worker thread and touches only the two fields, no controls.
            connected = globalMod.EstablishConnection(settings, false, false);
            if (connected)
                serialNo = globalMod.gGasMeter.DeviceSerialNo;
        }

        private void tmrConnect_Tick(object sender, EventArgs e)
        {
            // worker is set here because this timer is enabled only after the thread starts.
            if (worker.IsAlive)
                return;
            tmrConnect.Enabled = false;
            ShowState();
            if (connected)
                ReadSettings();
            else
                Misc.MsgBox("Could not connect to the meter.", MsgBoxStyle.Exclamation);
        }

        /// <summary>
        /// Shows the channel, cylinders and stroke the meter reports.
        /// </summary>
        private void ReadSettings()
        {
            CGasMeter meter = globalMod.gGasMeter;
            cbChannel.SelectedItem = meter.ReqInfoRPMChannel();
            cbCylinders.SelectedItem = meter.ReqRPMCylinders();
            cbStroke.SelectedItem = meter.ReqRPMStroke();
        }

        private void btnRead_Click(object sender, EventArgs e)
        {
            if (!globalMod.IsDeviceConnected())
                return;
            ReadSettings();
        }

        private void btnSet_Click(object sender, EventArgs e)
        {
            if (!globalMod.IsDeviceConnected())
                return;
            // The combos have no selection until ReadSettings succeeds, so all three are checked.
            if (cbChannel.SelectedItem == null || cbCylinders.SelectedItem == null || cbStroke.SelectedItem == null)
            {
                Misc.MsgBox("Please choose the channel, cylinders and stroke.", MsgBoxStyle.Exclamation);
                return;
            }
            CGasMeter meter = globalMod.gGasMeter;
            try
            {
                // An exception from one setter skips those after it, while those before it have
                // already been assigned.
                meter.RPMChannel = (GTRpmType)cbChannel.SelectedItem;
                meter.RPMCylinders = (GTEngineType)cbCylinders.SelectedItem;
                meter.RPMStroke = (GTEngineStroke)cbStroke.SelectedItem;
            }
            catch (Exception ex)
            {
                Misc.DisplayErrorMsg("Could not set the RPM settings.", ex);
                return;
            }
            // The setters don't all report failure, so what the meter now holds is read back.
            ReadSettings();
            // Built from the combo texts after the read-back, so it shows what the meter reported.
            Misc.MsgBox("The meter reports channel " + cbChannel.Text + ", " + cbCylinders.Text + ", " + cbStroke.Text + ".", MsgBoxStyle.Information);
        }

        private void btnCalibrate_Click(object sender, EventArgs e)
        {
            if (!globalMod.IsDeviceConnected())
                return;
            if (globalMod.gGasMeter.ReqRPMCalibrate() == GasCode.Success)
                Misc.MsgBox("RPM calibration done.", MsgBoxStyle.Information);
            else
                Misc.MsgBox("RPM calibration failed.", MsgBoxStyle.Critical);
        }

        private void btnInitialFft_Click(object sender, EventArgs e)
        {
            if (!globalMod.IsDeviceConnected())
                return;
            if (globalMod.gGasMeter.ReqRpmInitialFFTData(ref freqData) != GasCode.Success)
            {
                lblRpm.Text = "The initial FFT test gave no data.";
                return;
            }
            freqData.HasNewData();
            lblRpm.Text = "Initial FFT: " + freqData.initSampleCount + " samples at " + freqData.samplingFreq + " Hz, noise level " + freqData.noiseLevel;
            ShowPeaks(freqData.initFreq);
        }

        private void btnFft_Click(object sender, EventArgs e)
        {
            // Stopping needs no connection check; starting does.
            if (tmrFft.Enabled)
            {
                tmrFft.Enabled = false;
                btnFft.Text = "Start FFT Test";
                return;
            }
            if (!globalMod.IsDeviceConnected())
                return;
            lastFreq = 0;
            tmrFft.Enabled = true;
            btnFft.Text = "Stop FFT Test";
        }

        /// <summary>
        /// Reads the current spectrum and shows the meter's rpm with FreqBlock's estimate from
        /// the same peaks. A two-stroke engine fires every turn, so it counts as twice the
        /// cylinders of FreqBlock's four-stroke reckoning.
        /// </summary>
        private void tmrFft_Tick(object sender, EventArgs e)
        {
            // A failed request or lost connection only skips this tick; the timer keeps running.
            if (!globalMod.IsDeviceConnected() || globalMod.gGasMeter.ReqRpmFFTData(ref freqData) != GasCode.Success)
                return;
            if (!freqData.HasNewData())
                return;

            // The enum's integer value is taken as the cylinder count; for a two-stroke engine a
            // value of 2 becomes 4. A count of 0 or below, or no peaks, leaves "-".
            int cylinders = (int)freqData.cylinders;
            if (freqData.stroke == GTEngineStroke.TWO_STROKE)
                cylinders *= 2;
            string pcRpm = "-";
            if (cylinders > 0 && freqData.currFreq.Count > 0)
            {
                // A new block is built each tick from this spectrum's peaks; FindFreq gets empty
                // lists and the previous frequency, and the found frequency is read back from
                // block.freq.
                FreqBlock block = new FreqBlock(cylinders);
                foreach (RpmFreqPoint p in freqData.currFreq)
                    block.Add(p.frequency, p.magnitude);
                block.setRpmRange(RPM_MIN, RPM_MAX);
                block.FindFreq(new List<string>(), new List<float>(), new List<float>(), lastFreq);
                lastFreq = block.freq;
                pcRpm = block.GetRpm(cylinders).ToString("0");
            }

            lblRpm.Text = "Meter: " + freqData.currentRpm.ToString("0") + " rpm    From peaks: " + pcRpm + " rpm\r\n"
                + freqData.channel + ", " + freqData.cylinders + ", " + freqData.stroke + ", noise level " + freqData.noiseLevel;
            ShowPeaks(freqData.currFreq);
        }

        private void ShowPeaks(List<RpmFreqPoint> points)
        {
            // The list is replaced as a whole on each call.
            lbPeaks.Items.Clear();
            foreach (RpmFreqPoint p in points)
                lbPeaks.Items.Add(p.frequency.ToString("0.00") + " Hz    magnitude " + p.magnitude.ToString("0.00"));
        }

        /// <summary>
        /// The connection is closed only when this form opened it.
        /// </summary>
        private void frmRpmTest_FormClosing(object sender, FormClosingEventArgs e)
        {
            // Stopped first, so no tick queries a meter that is being shut down.
            tmrFft.Enabled = false;
            if (closeConnectionOnExit && globalMod != null)
            {
                globalMod.ShutdownGasMeter();
            }
        }
    }
}
