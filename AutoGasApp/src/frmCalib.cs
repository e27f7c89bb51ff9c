/*
 * Provides the calibration and configuration window for a connected gas analyser, which also reads
 * and writes smoke meter settings through the same gas meter object. On load the form either uses
 * the connection passed to its constructor or opens its own through a login dialog; in the second
 * case it shuts the meter down when the form closes. A one-shot startup timer pauses the meter's
 * background processing, fills every tab from device requests in UpdateFormData, and then starts
 * the refresh timer. The refresh timer, gated by IsFormLoaded, updates the live gas readings and
 * the controls of whichever tab is selected. Button handlers such as the date and RPM setters each
 * write a single value back to the meter.
 */
using System;
using System.ComponentModel;
using System.Diagnostics.Eventing.Reader;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using InTheHand.Net.Sockets;
using InTheHand.Net.Bluetooth;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using AutoGasLib;
using System.IO;
using System.Diagnostics.CodeAnalysis;
using GasLibVb;

namespace AutoGasApp
{
	public partial class frmCalib : Form
	{
        // Variables
        bool IsFormLoaded;

        /// <summary>
        /// Shared application state that supplies the connection check, the gas meter and the
        /// shutdown call. It stays null until frmCalib_Load creates one, which happens only when
        /// none was passed in.
        /// </summary>
        private CGlobal globalMod;
        /// <summary>
        /// Taken from globalMod.gGasMeter in frmCalib_Load. Every device request and the
        /// HaltBackgroundProcess flag go through this object.
        /// </summary>
        private CGasMeter gasMeter;
        /// <summary>
        /// True only when frmCalib_Load created the connection itself. In that case
        /// frmCalib_FormClosing closes the simulator window and shuts the gas meter down; a
        /// connection passed in by the caller is left open for its owner.
        /// </summary>
        private bool closeConnectionOnExit;

        // modules
        private GasSettings settings;
        /// <summary>
        /// Simulator control window. ShowSimulatorWindow creates or rebinds it, and it is closed on
        /// form closing when this form owns the connection.
        /// </summary>
        private frmSimCtrl frmSimulator;
        /// <summary>
        /// Set in the constructor from the settings. It stays null if looking up or creating the
        /// directory throws.
        /// </summary>
        private string calibTokensDir;

        // for leak test
        private System.Timers.Timer leakTestTimer;

        // Gas calibration
        private DateTime previousCalibration;

        // Live Data
        private int liveDataIndex;

        // Live Status
        private int liveStatusIndex;

        // live errors
        private int liveErrorIndex;

        // smoke meter calib
        private TestStepState smokecalib_state;
        private SmokeCalibProcedure smokecalib_proc;
        private SmokeCalibData smokecalib_data;

        // Controls
        private IContainer components;
        internal Label Label31;
        internal TextBox txtCalibMonthsGas;
        internal Button btnLockMeter;
        internal ComboBox cbRpmSource;
        internal Button btnFormat;
        internal Button btnCalibSetMonthsGas;
        internal Button btnGasCalibDateSet;
        internal Button btnDeviceDateSet;
        internal Button btnRPMSet;
        internal TabControl tabConfig;
        internal TabPage pageConfDeviceInfo;
        internal ComboBox cbModelType;
        internal TextBox txtGasBenchVer;
        internal TextBox txtGasbenchId;
        internal TextBox txtZigbee;
        internal TextBox txtBluetooth;
        internal TextBox txtCalDue;
        internal TextBox txtCalDate;
        internal TextBox txtModel;
        internal TextBox txtBrand;
        internal TextBox txtVersion;
        internal Label Label6;
        internal Label Label16;
        internal Label Label5;
        internal Label Label15;
        internal Label Label4;
        internal Label Label3;
        internal Label Label26;
        internal Label Label19;
        internal Label Label2;
        internal TabPage pageConfGasCalib;
        internal Button btnStoreGasCertDb;
        internal ComboBox cbActualHcType;
        internal GroupBox GroupBox2;
        internal Button btnCalibRestoreFactoryDefault;
        internal Button btnCalibInstallNox;
        internal GroupBox GroupBox1;
        internal Button btnCalibLeaktest;
        internal Button btnCalibZeroing;
        internal Label Label29;
        internal ComboBox cbCalibCtrlInlsets;
        internal Button btnCalibCtrlPump;
        internal Button btnCalibCert;
        internal TextBox txtActualHC;
        internal TextBox txtActualCO2;
        internal TextBox txtActualCO;
        internal Label lblMeasuredHC;
        internal Label lblMeasuredCO2;
        internal Label lblMeasuredCo;
        internal Label Label11;
        internal Label Label10;
        internal Label Label9;
        internal Label Label8;
        internal Label Label7;
        internal Button btnGasCalibrate;
        internal TabPage pageConfTempCalib;
        internal LinkLabel lnkTempPoint2;
        internal LinkLabel lnkTempPoint1;
        internal Label Label25;
        internal TextBox txtTempPoint2;
        internal TextBox txtTempPoint1;
        internal Label lblTempPoint2;
        internal Label Label23;
        internal Label Label18;
        internal Label lblTempPoint1;
        internal Label Label20;
        internal Label Label21;
        internal Label Label22;
        internal Label Label24;
        internal Button btnTempCalib;
        internal TabPage pageConfConfiguration;
        internal Label Label13;
        internal Label Label28;
        internal Label Label27;
        internal Label Label17;
        internal Label Label12;
        internal DateTimePicker dtCalibDateGas;
        internal DateTimePicker dtDeviceDate;
        internal System.Windows.Forms.Timer tmrStartup;
        internal OpenFileDialog diagOpenFwFile;
        internal System.Windows.Forms.Timer tmrRefresh;
        internal Label Label33;
        internal Label lblVersion;
        private Button btnRunBootloader;
        internal TextBox txtRegion;
        internal Label label14;
        private TabPage pageConfSmoke;
        internal Label label30;
        internal CheckBox chkSmokeFastPass;
        internal TextBox txtCalibMonthsSmoke;
        internal Button btnCalibSetMonthsSmoke;
        internal Button btnSmokeCalibDateSet;
        internal Label Label36;
        internal Label Label35;
        internal Label Label34;
        internal DateTimePicker dtCalibDateSmoke;
        internal Button btnSmokeCertView;
        internal Button btnStoreSmokeCertDb;
        private GroupBox groupBox3;
        private Label label37;
        private TextBox txtSmokeLimitOil;
        private Label label40;
        private TextBox txtSmokeLimitFastPass;
        private Label label39;
        private TextBox txtSmokeLimitTurbo;
        private Label label38;
        private TextBox txtSmokeLimitNonTurbo;
        private Label label44;
        private Label label43;
        private Label label42;
        private Label label41;
        internal Button btnSmokeLimitSet;
        internal TextBox txtCalibWCFilter;
        internal Label label45;
        internal Label label46;
        internal Button btnCalibSetWCFilter;
        private Button btnPrinterTest;
        private Button btnRpmCalibrate;
        internal ComboBox cbRPMStroke;
        internal ComboBox cbRPMCylinders;
        internal Button btnRPMStrokeSet;
        internal Button btnRPMCylindersSet;
        internal Label label48;
        internal Label label47;
        private Button btnZeroSmoke;
        private TabPage pageLiveData;
        internal Label label49;
        private ListView lvLiveData;
        private ColumnHeader columnHeader1;
        private ColumnHeader columnHeader2;
        private ColumnHeader columnHeader3;
        private Button btnObd2Connect;
        private TabPage pageLiveStatus;
        private ListView lvLiveStatus;
        private ColumnHeader columnHeader4;
        private ColumnHeader columnHeader6;
        internal Label label50;
        private Button btnSmokeWeeklyCheck;
        private Panel panel1;
        private RadioButton rbLiveDataSmoke;
        private RadioButton rbLiveDataGas;
        private Panel panel2;
        private RadioButton rbLiveStatusSmoke;
        private RadioButton rbLiveStatusGas;
        internal TextBox txtBoardVerRPM;
        internal TextBox txtBoardVerMain;
        internal Button btnBoardVerSet;
        internal Label label53;
        internal Label label52;
        internal Label label51;
        internal TextBox txtGasSerialNo;
        internal Button btnGasSerialNoSet;
        internal Label Label1;
        internal TextBox txtSmokeSerialNo;
        internal Button btnSmokeSerialNoSet;
        internal Label label54;
        private Button btnRefresh;
        internal Button btnCalibSetWCDate;
        internal Label label55;
        internal DateTimePicker dtCalibWCDate;
        private TabPage pageConfSmokeCalib;
        internal Label label56;
        private GroupBox groupBox4;
        private Label lblSmCalibTitle;
        private Label lblSmCalibMsg;
        private Button btnSmCalibStart;
        private CheckBox ckSmCalibFilter3;
        private CheckBox ckSmCalibFilter2;
        private CheckBox ckSmCalibFilter1;
        private Label label59;
        private Button btnSmCalibNext;
        private Button btnSmCalibRetrieve;
        private Button btnSmCalibFlush;
        internal PictureBox pbHeaderStrip;
        private GroupBox groupBox5;
        private TextBox txtAmbientTemp;
        private Label label61;
        private Label label60;
        private TextBox txtAmbientPress;
        private Label label63;
        private Label label62;
        private TextBox txtAmbientHumidity;
        private Label label64;
        private Label label65;
        internal Label lblMeasuredO2;
        internal Label label72;
        private GroupBox gpOtherSettings;
        private Label label73;
        private Label label70;
        private TextBox txtO2VoltMax;
        internal Button btnOtherSettingSet;
        private TextBox txtO2VoltMin;
        private TabPage pageLiveError;
        internal Label label74;
        private Panel panel3;
        private RadioButton rbLiveErrorSmoke;
        private RadioButton rbLiveErrorGas;
        private ListView lvLiveError;
        private ColumnHeader columnHeader5;
        private ColumnHeader columnHeader7;
        internal Label label32;
        private Label label75;
        internal Button btnOtherSettingRetrieve;
        private Label label76;
        private TextBox txtFanAmbientStop;
        private TextBox txtFanAmbientTrigger;
        private Label label77;
        private Label label78;
        internal Button btnOtherSettingClr;
        private TextBox tbSmCalibFilter1;
        private TextBox tbSmCalibFilter3;
        private TextBox tbSmCalibFilter2;
        private Button btnPairSmokeMeter;
        internal Label lblMeasuredVacuum;
        internal Label labelVacuum;
        private GroupBox gpOffsetFormula;
        private TextBox txtOffsetNoxC;
        private TextBox txtOffsetHcC;
        private TextBox txtOffsetO2C;
        private TextBox txtOffsetCo2C;
        private TextBox txtOffsetCoC;
        private TextBox txtOffsetNoxM;
        private Label label69;
        private TextBox txtOffsetHcM;
        private Label label68;
        internal Button btnOffsetRetrieve;
        internal Button btnOffsetSet;
        internal Button btnOffsetClr;
        private TextBox txtOffsetO2M;
        private TextBox txtOffsetCo2M;
        private TextBox txtOffsetCoM;
        private Label label66;
        private Label label67;
        private Label label71;
        internal Label labelSmConnectionStatus;
        private Label label58;
        private Label label57;
        private TextBox tbSmCalibFilterK1;
        private TextBox tbSmCalibFilterK2;
        private TextBox tbSmCalibFilterK3;
        private CheckBox cbValueToggle;

        /// <summary>
        /// Base window title. tmrStartup_Tick appends a loading note to it and restores it when
        /// loading ends.
        /// </summary>
        private string calibwin_title = AutoGasLib.Config.GetApplicationName();
        #region " Windows Form Designer generated code "

        /// <summary>
        /// Either argument may be null. A null gasSettings is replaced here by freshly loaded
        /// settings, and a null globalModule makes frmCalib_Load run a login to connect. The
        /// constructor does no device access.
        /// </summary>
        public frmCalib(CGlobal globalModule, GasSettings gasSettings)
        {
            //This call is required by the Windows Form Designer.
            InitializeComponent();

            globalMod = globalModule;
            this.settings = gasSettings;
            previousCalibration = new DateTime();

            // Corrected settings
            if (this.settings == null)
            {
                // The false argument is passed as is, and LoadSettings fills the object before its
                // tokens path is read below.
                this.settings = new GasSettings(false);
                settings.LoadSettings();
            }

            try { 
                // Any failure while resolving or creating the directory is only logged, so the
                // form still opens.
                this.calibTokensDir = this.settings.GetCalibTokensDirPath();
                if (!Directory.Exists(this.calibTokensDir))
                {
                    Directory.CreateDirectory(this.calibTokensDir);
                }
            }
            catch (Exception x)
            {
                AutoGasLib.Misc.LogError("Error locating tokens directory", x.Message);
            }
        }

        #endregion

        private void frmCalib_Load(object sender, EventArgs e)
        {
            // stop refreshing while we manipulate form controls
            this.tmrRefresh.Enabled = false;

            // if no connection was handed over, connect to gas bench
            if (this.globalMod == null)
            {
                // No connection was passed in, so a new CGlobal is created and the modal login
                // dialog is expected to connect it. The connection check after the dialog decides
                // whether the form stays open.
                this.globalMod = new CGlobal(null);
                frmLogin frm = new frmLogin(this.globalMod, null, false);
                frm.StartPosition = FormStartPosition.CenterScreen;
                frm.ShowDialog();
                // The IsDisposed check keeps an already disposed dialog from being disposed a
                // second time.
                if (!frm.IsDisposed)
                {
                    frm.Dispose();
                }

                // Set before the connection check, so that if the form closes here,
                // frmCalib_FormClosing still shuts down whatever the login left open.
                this.closeConnectionOnExit = true;
                if (!this.globalMod.IsDeviceConnected())
                {
                    this.Close();
                    return;
                }
            }
            else
            {
                this.closeConnectionOnExit = false;
            }

            if (this.globalMod != null)
            {
                // gasMeter must be set before tmrStartup fires, because the startup and refresh
                // handlers use it without null checks.
                this.gasMeter = this.globalMod.gGasMeter;
            }

            // check if we can proceed
            if (!this.globalMod.IsDeviceConnected())
            {
                // Covers a passed-in module that is not connected. Returning here also means the
                // startup timer is never started.
                this.Close();
                return;
            }

            // show simulator window if we're using the simulator
            if (Config.IsSimulator())
            {
                // The simulator window is opened or reused only when the meter's channel is the
                // simulator.
                ShowSimulatorWindow();
            }

            // The certificate database buttons on the gas and smoke pages appear only when
            // CalibrationDb reports the internal version.
            if (!AutoGasLib.CalibrationDb.IsAutoTestInternalVersion())
            {
                this.btnStoreGasCertDb.Visible = false;
                this.btnStoreSmokeCertDb.Visible = false;
            }
            else
            {
                this.btnStoreGasCertDb.Visible = true;
                this.btnStoreSmokeCertDb.Visible = true;
            }

            // Serial numbers can be edited and sent. Board versions, model type and calibration
            // dates are shown read-only, with their set buttons hidden.
            this.txtGasSerialNo.ReadOnly = false;
            this.btnGasSerialNoSet.Visible = true;

            // Indicate board version as read-only
            this.txtBoardVerMain.ReadOnly = true;
            this.txtBoardVerRPM.ReadOnly = true;
            this.btnBoardVerSet.Visible = false;

            // Indicate read-only controls
            this.cbModelType.Enabled = false;
            this.dtCalibDateGas.Enabled = false;
            this.btnGasCalibDateSet.Visible = false;
            this.btnFormat.Visible = true;
            this.btnObd2Connect.Visible = true;
            this.btnRunBootloader.Visible = true;

            this.labelVacuum.Visible = true;
            this.lblMeasuredVacuum.Visible = true;

            this.txtSmokeSerialNo.ReadOnly = false;
            this.btnSmokeSerialNoSet.Visible = true;
            this.dtCalibDateSmoke.Enabled = false;
            this.btnSmokeCalibDateSet.Visible = false;
            this.btnSmCalibFlush.Visible = false;
            this.btnSmCalibRetrieve.Visible = false;
            this.lblVersion.Text = "v2.00.18";

            // start loading
            this.tmrStartup.Interval = 500;
            // Device loading is deferred to tmrStartup_Tick 500 ms later, so the form can paint
            // before the blocking requests start.
            this.tmrStartup.Enabled = true;
        }

        /// <summary>
        /// Disposes the form after it has closed; any exception from disposal is ignored.
        /// </summary>
        private void frmCalib_FormClosed(object sender, FormClosedEventArgs e)
        {
            try { 
                base.Dispose();
            }
            catch (Exception ex) { }            
        }

        private void frmCalib_FormClosing(object sender, FormClosingEventArgs e)
        {
            // Refresh is stopped first so that no tick queries the meter while it is being shut
            // down.
            this.tmrRefresh.Enabled = false;

            if (this.closeConnectionOnExit && this.globalMod != null)
            {
                if(Config.IsSimulator() && frmSimulator != null)
                {
                    try
                    {
                        frmSimulator.Close();
                    }
                    catch (Exception ex){ }
                }

                // Reached only when this form created the connection; a connection passed in by
                // the caller stays open.
                this.globalMod.ShutdownGasMeter();
            }
        }

        /// <summary>
        /// Shows the simulator control window bound to the comm stream's current simulator. Nothing
        /// happens unless Config reports simulator mode, the meter and its comm stream exist, and
        /// the channel is SIMULATOR.
        /// </summary>
        private void ShowSimulatorWindow()
        {
            if (!Config.IsSimulator())
                return;

            Simulator simObj = null;
			CGasMeter gMeter = this.globalMod.gGasMeter;
            if (gMeter != null)
            {
                GasLibVb.CComStream commObj = gMeter.GetCommStream();
                if (commObj != null)
                {
                    if (commObj.GetCurrentChannel() == Channels.SIMULATOR)
                    {
                        simObj = commObj.GetSimulator();
                        // A new window is built when none exists or the previous one was disposed,
                        // for example after the user closed it. A live window is simply pointed at
                        // the current simulator object.
                        if (this.frmSimulator == null || this.frmSimulator.IsDisposed)
                        {
                            if (this.frmSimulator != null)
                            {
                                try { 
                                    this.frmSimulator.Close();
                                    this.frmSimulator.Dispose();
                                }
                                catch (Exception ex) { }
                            }

                            this.frmSimulator = new frmSimCtrl(simObj);
                        }
                        else
                        {
                            this.frmSimulator.SetSimulator(simObj);
                        }
                        this.frmSimulator.Show();
                        this.frmSimulator.Validate();
                    }
                }
            }
        }

        /// <summary>
        /// Runs once: the timer disables itself immediately, so the 500 ms delay set in
        /// frmCalib_Load triggers a single load.
        /// </summary>
        private void tmrStartup_Tick(object sender, EventArgs e)
        {
            this.tmrStartup.Enabled = false;

            this.IsFormLoaded = false;

            this.Text = calibwin_title + " (loading... please wait)";
            // The meter's background processing is paused and given a second to settle, so
            // UpdateFormData's requests don't interleave with it. The Sleep blocks the UI thread
            // meanwhile.
            this.gasMeter.HaltBackgroundProcess = true;
            System.Threading.Thread.Sleep(1000);

            this.UpdateFormData();

            this.gasMeter.HaltBackgroundProcess = false;
            this.Text = calibwin_title;

            // IsFormLoaded gates the updates in tmrRefresh_Tick. The refresh timer starts only
            // after loading has finished, so live updates never run against a half-filled form.
            this.IsFormLoaded = true;

            this.tmrRefresh.Enabled = true;
        }

        /// <summary>
        /// Queries the meter for every value shown on the device info, configuration and smoke tabs
        /// and writes the results into the controls. When the device is disconnected it returns
        /// without changing anything. Otherwise the whole form is disabled and the meter's
        /// background processing is halted until the end, where both are restored. Fixed sleeps
        /// between groups of requests pace the traffic to the device.
        /// </summary>
        private void UpdateFormData()
        {
            if (!this.globalMod.IsDeviceConnected())
            {
                return;
            }

            this.Enabled = false;

            // clear the calibration button data
            this.cbActualHcType.SelectedIndex = 0;

            DateTime tDate;
            int i;
            AutoGasLib.GTRpmType rType;
            AutoGasLib.GTEngineStroke rStroke;
            bool updateEnabled = true;

            // tmrStartup_Tick also sets this flag. This method clears it again at its end, before
            // the caller does.
            this.gasMeter.HaltBackgroundProcess = true;
            System.Threading.Thread.Sleep(500);

            // get gas analyser info
            this.txtGasSerialNo.Text = this.gasMeter.ReqInfoSerialNo();
            this.txtBrand.Text = this.gasMeter.ReqInfoManufacturer();
            this.txtModel.Text = this.gasMeter.ReqInfoModelName();
            this.txtVersion.Text = this.gasMeter.ReqInfoVersionNo();
            // The region code is turned into text by the meter's own ToString overload.
            this.txtRegion.Text = this.gasMeter.ToString(this.gasMeter.ReqInfoRegionCode());
            // ReqDeviceHardwareVersion fills GasBoardVersion, which the next two lines read, so
            // this call must come first.
            this.gasMeter.ReqDeviceHardwareVersion();
            this.txtBoardVerMain.Text = this.gasMeter.GasBoardVersion.mainBoard.ToString();
            this.txtBoardVerRPM.Text = this.gasMeter.GasBoardVersion.rpmBoard.ToString();
            // Refresh repaints the boxes filled so far, because the UI thread stays busy until the
            // method ends.
            this.Refresh();
            System.Threading.Thread.Sleep(500);

            // get gas calibration cert
            System.Threading.Thread.Sleep(500);
            // When the certificate request fails, both certificate boxes show dashes instead of
            // keeping stale values.
            if (!this.gasMeter.ReqInfoGasCalibration())
            {
                this.txtCalDate.Text = "---";
                this.txtCalDue.Text = "---";
            }
            else
            {
                // Both dates come from CalibCertGas as filled by the successful request and are
                // shown in the PC's short date format.
                this.txtCalDate.Text = this.gasMeter.CalibCertGas.calDate.ToShortDateString();
                this.txtCalDue.Text = this.gasMeter.CalibCertGas.expiry.ToShortDateString();
            }
            System.Threading.Thread.Sleep(500);

            this.txtBluetooth.Text = this.gasMeter.ReqInfoBluetoothName();
            this.txtZigbee.Text = this.gasMeter.ReqInfoZigbeeMac();

            // get gas bench info
            this.gasMeter.ReqInfoGasBenchDeviceInfo();
            // ReqInfoGasBenchDeviceInfo, called just before, fills GasBenchInfo. The version box
            // shows the version followed by the build date in parentheses.
            this.txtGasbenchId.Text = this.gasMeter.GasBenchInfo.SerialNo;
            this.txtGasBenchVer.Text = this.gasMeter.GasBenchInfo.VersionNo + " (" + this.gasMeter.GasBenchInfo.BuildDate + ")";
            this.Refresh();

			// Combo index 1 is 4 gas, 2 is 5 gas (with NOx), and any other model is index 0.
			AutoGasLib.DEV_MODELTYPE dModelType = this.gasMeter.DevModelType;
			if (dModelType == AutoGasLib.DEV_MODELTYPE.FOURGAS)
			{
				this.cbModelType.SelectedIndex = 1;
			}
			else if (dModelType == AutoGasLib.DEV_MODELTYPE.FIVEGAS)
			{
				this.cbModelType.SelectedIndex = 2;
			}
			else
			{
				this.cbModelType.SelectedIndex = 0;
			}

            // get device date
            tDate = this.gasMeter.ReqInfoDateTime();
            // DateTimePicker.Value throws when a date lies outside the picker's MinDate and
            // MaxDate. For the device date that error is swallowed, and the picker keeps its
            // previous value.
            try
            {
                this.dtDeviceDate.Value = tDate;
            }
            catch
            {
            }

            // get gas calibration date
            tDate = this.gasMeter.GasCalibrationDate;
            // An out-of-range calibration date is replaced by the current PC date.
            try
            {
                this.dtCalibDateGas.Value = tDate;
            }
            catch
            {
                this.dtCalibDateGas.Value = DateTime.Now;
            }
            this.txtCalibMonthsGas.Text = this.gasMeter.GasCalibrationPeriod.ToString();

            // RPM source
            rType = this.gasMeter.ReqInfoRPMChannel();
            // Combo order is battery, inductive pickup, accelerometer, OBD. btnRPMSet_Click
            // depends on the same order. An unknown type leaves nothing selected.
            switch (rType)
            {
                case AutoGasLib.GTRpmType.Battery:
                    {
                        this.cbRpmSource.SelectedIndex = 0;
                        break;
                    }

                case AutoGasLib.GTRpmType.InductivePickup:
                    {
                        this.cbRpmSource.SelectedIndex = 1;
                        break;
                    }

                case AutoGasLib.GTRpmType.Accelerometer:
                    {
                        this.cbRpmSource.SelectedIndex = 2;
                        break;
                    }

                case AutoGasLib.GTRpmType.OBD_Engine:
                    {
                        this.cbRpmSource.SelectedIndex = 3;
                        break;
                    }

                default:
                    {
                        // Clears the selection, so pressing btnRPMSet_Click without choosing a
                        // source would send Battery.
                        this.cbRpmSource.SelectedIndex = -1;
                        break;
                    }
            }

            // RPM Cylinder Count
            AutoGasLib.GTEngineType rCyl = this.gasMeter.RPMCylinders;

            // The list is rebuilt on every load with the entries "1" to "10". Clear also resets
            // the selection to none.
            this.cbRPMCylinders.Items.Clear();
            for (i = 1; i <= 10; i++)
            {
                this.cbRPMCylinders.Items.Add(i.ToString());
            }
            // Entry n sits at index n−1. For RPMCylinders equal to 4, both tests pass and index 3,
            // the entry "4", is selected. A value of 0 becomes 255 after subtracting one and
            // casting to byte, fails the second test and leaves nothing selected.
            if (((int)rCyl) < this.cbRPMCylinders.Items.Count && ((byte)(((int)rCyl) - 1)) < this.cbRPMCylinders.Items.Count)
            {
                this.cbRPMCylinders.SelectedIndex = (byte)(((int)rCyl) - 1);
            }

            // RPM Stroke
            rStroke = this.gasMeter.RPMStroke;

            this.cbRPMStroke.Items.Clear();
            this.cbRPMStroke.Items.Add("2 Stroke");
            this.cbRPMStroke.Items.Add("4 Stroke");
            // Any stroke other than TWO_STROKE is shown as 4 Stroke.
            if (rStroke == AutoGasLib.GTEngineStroke.TWO_STROKE)
            {
                this.cbRPMStroke.SelectedIndex = 0;
            }
            else
            {
                this.cbRPMStroke.SelectedIndex = 1;
            }

            if (updateEnabled)
            {
                System.Threading.Thread.Sleep(500);

                // get smoke calibration cert
                tDate = this.gasMeter.SmokeCalibrationDate;
                try
                {
                    this.dtCalibDateSmoke.Value = tDate;
                }
                catch
                {
                    this.dtCalibDateSmoke.Value = DateTime.Now;
                }
                // ctr counts failed tries. The test ctr++ >= 3 is false for 0, 1 and 2, so there
                // are at most four reads 10 ms apart. The loop stops on the first reply of at most
                // 99999, or keeps the fourth reply whatever its value. Convert.ToUInt32 throws on
                // a reply that is not a number fitting a uint.
                uint ctr = 0;
                uint noSerialNo = 0;
                while (true)
                {
                    noSerialNo = Convert.ToUInt32(this.gasMeter.ReqInfoSerialNo());
                    if (noSerialNo >= 0 && noSerialNo <= 99999)
                    {
                        break;
                    }

                    if (ctr++ >= 3)
                    {
                        break;
                    }

                    System.Threading.Thread.Sleep(10);
                    Console.WriteLine("smoke s/n={0} -> retry={1}", noSerialNo, ctr);
                }

                // The smoke serial box shows the last value from the loop, even if it never fell
                // within range.
                this.txtSmokeSerialNo.Text = noSerialNo.ToString();
                this.txtCalibMonthsSmoke.Text = this.gasMeter.SmokeCalibrationPeriod.ToString();
                // The weekly check filter is shown as an absorption value in EOPL_215_UNFILTERED
                // units.
                this.txtCalibWCFilter.Text = this.gasMeter.SmokeWeeklyCheckFilter.ToAbsorption(AutoGasLib.Units.EOPL_215_UNFILTERED).ToString();
                this.chkSmokeFastPass.Checked = this.gasMeter.ReqFastPass;

                // get smoke config from gas analyser
                AutoGasLib.GTSmokeConfig smConfig = this.gasMeter.SmokeConfig;
                // smConfig is handed to ReqSmokeConfig with false before its fields are displayed
                // below, so the limits shown are whatever that call leaves in the object.
                this.gasMeter.ReqSmokeConfig(smConfig, false);

                // weekly check date and filter
                var weeklyCheck = new AutoGasLib.WeeklyCheck();
                // Likewise, a new WeeklyCheck is passed with false and its checkDate is then
                // shown. An out-of-range date leaves the picker unchanged.
                this.gasMeter.ReqSetWeeklyCheck(weeklyCheck, false);
                try
                {
                    this.dtCalibWCDate.Value = weeklyCheck.checkDate;
                }
                catch
                {
                }

                // The oil temperature limit is shown without decimals and the three smoke limits
                // with two.
                txtSmokeLimitOil.Text = smConfig.temperatureLimit.ToString("0");
                this.txtSmokeLimitNonTurbo.Text = smConfig.limitNonTurbo.Value.ToString("0.00");
                this.txtSmokeLimitTurbo.Text = smConfig.limitTurbo.Value.ToString("0.00");
                this.txtSmokeLimitFastPass.Text = smConfig.limitFastPass.Value.ToString("0.00");

                this.Refresh();
            }

            // smoke calib: filter
            this.ckSmCalibFilter1.Checked = true;
            // Filter 1 is always checked and locked; filters 2 and 3 start unchecked for the
            // operator to add.
            this.ckSmCalibFilter1.Enabled = false;
            this.ckSmCalibFilter2.Checked = false;
            this.ckSmCalibFilter3.Checked = false;

            // disable printer test for OPL LED
            if(this.gasMeter.GasErrors.LEDBoard_Err)
            {
                // When an LED board error is flagged, the printer test button is hidden. This code
                // does not make it visible again when the flag is clear.
                this.btnPrinterTest.Visible = false;
            }

            // hide RPM gain calibration button
            this.btnRpmCalibrate.Visible = false;

            this.Refresh();
            this.Enabled = true;
            // Background processing resumes only after all the requests above have finished.
            this.gasMeter.HaltBackgroundProcess = false;
        }

        #region "Gas Bench functions"

        private bool IsDeviceConnected()
        {
            return globalMod.IsDeviceConnected();
        }

        /// <summary>
        /// Shows the latest values held in gasMeter.GasData. It sends no request itself, so the
        /// readings are only as fresh as the meter's background processing keeps them.
        /// </summary>
        private void UpdateGasReadings()
        {
            if (!IsDeviceConnected())
            {
                return;
            }

            lblMeasuredCo.Text = AutoGasLib.GasTestType.PrintGas(AutoGasLib.GasFields.CO, this.gasMeter.GasData.Co);
            lblMeasuredCO2.Text = AutoGasLib.GasTestType.PrintGas(AutoGasLib.GasFields.CO2, this.gasMeter.GasData.Co2);
            // HC is divided by 0.523 before formatting; the other gases are shown as read.
            lblMeasuredHC.Text = AutoGasLib.GasTestType.PrintGas(AutoGasLib.GasFields.HC, this.gasMeter.GasData.Hc / 0.523f);
            lblMeasuredO2.Text = AutoGasLib.GasTestType.PrintGas(AutoGasLib.GasFields.O2, this.gasMeter.GasData.O2);
            // Vacuum is written only while its label is visible, which frmCalib_Load ensures.
            if (lblMeasuredVacuum.Visible)
            {
                this.lblMeasuredVacuum.Text = gasMeter.GasData.VacuumPressure.ToString("0.0") + " mBar";
            }

        }
        #endregion

        private void ResizeForm()
        {
        }

        /// <summary>
        /// The timer is stopped for the duration of the handler and restarted at its end, so a slow
        /// device update can't make ticks pile up or run re-entrantly.
        /// </summary>
        private void tmrRefresh_Tick(object sender, EventArgs e)
        {
            this.tmrRefresh.Enabled = false;

            if (this.IsFormLoaded)
            {
                this.UpdateGasReadings();

                // Read once per tick, so every control on the smoke pages reflects the same
                // connection state.
                bool smokeConnected = this.gasMeter.GasStatus.SmokeMeterConnected;
                // Only the selected tab's lists or buttons are updated, which limits each tick's
                // work to one page.
                if (this.tabConfig.SelectedTab == this.pageLiveData)
                {
                    this.UpdateLiveData();
                }
                else if (this.tabConfig.SelectedTab == this.pageLiveStatus)
                {
                    this.UpdateLiveStatus();
                }
                else if (this.tabConfig.SelectedTab == this.pageLiveError)
                {
                    this.UpdateLiveError();
                }
                else if (this.tabConfig.SelectedTab == this.pageConfSmoke)
                {
                    if (smokeConnected)
                    {
                        this.labelSmConnectionStatus.Text = "Connected";
                        this.labelSmConnectionStatus.ForeColor = Color.Green;
                    }
                    else
                    {
                        // flash the status text while not connected
                        this.labelSmConnectionStatus.Text = "NOT Connected";
                        // Alternates between red and transparent on each tick. On the first tick
                        // after the link drops, a green label turns red.
                        this.labelSmConnectionStatus.ForeColor = this.labelSmConnectionStatus.ForeColor == Color.Transparent ? Color.Red : Color.Transparent;
                    }

                    // Every setter on the smoke page is usable only while the smoke meter is
                    // connected, and this is rechecked on each tick.
                    this.btnSmokeSerialNoSet.Enabled = smokeConnected;
                    this.btnSmokeCalibDateSet.Enabled = smokeConnected;
                    this.btnCalibSetMonthsSmoke.Enabled = smokeConnected;
                    this.btnCalibSetWCDate.Enabled = smokeConnected;
                    this.btnCalibSetWCFilter.Enabled = smokeConnected;
                    this.chkSmokeFastPass.Enabled = smokeConnected;
                    this.btnSmokeLimitSet.Enabled = smokeConnected;
                    this.btnZeroSmoke.Enabled = smokeConnected;
                    this.btnSmokeCertView.Enabled = smokeConnected;
                }
                else if (this.tabConfig.SelectedTab == this.pageConfSmokeCalib)
                {
                    // The smoke calibration steps are likewise enabled only while the smoke meter
                    // is connected.
                    this.btnSmCalibStart.Enabled = smokeConnected;
                    this.btnSmCalibNext.Enabled = smokeConnected;
                    this.btnSmCalibFlush.Enabled = smokeConnected;
                    this.btnSmCalibRetrieve.Enabled = smokeConnected;
                }
            }

            // Runs on every tick, even before IsFormLoaded is set and regardless of which tab is
            // selected.
            this.smoke_calib_page_refresh();
            this.tmrRefresh.Enabled = true;
        }

        #region "Device Info"

        /// <summary>
        /// Writes the picked date to the device. An exception from the setter is shown and ends the
        /// handler before the success message, which asks for the analyser to be rebooted.
        /// </summary>
        private void btnDeviceDateSet_Click(object sender, EventArgs e)
        {
            if (!IsDeviceConnected())
            {
                return;
            }

            DateTime date = dtDeviceDate.Value;
            // Only the year, month and day come from the picker. The hours, minutes and seconds
            // come from the PC clock when the button is clicked.
            var dtDate = new DateTime(date.Year,
                                    date.Month,
                                    date.Day,
                                    DateTime.Now.Hour,
                                    DateTime.Now.Minute,
                                    DateTime.Now.Second);

            try
            {
                this.gasMeter.DeviceDateTime = dtDate;
            }
            catch (Exception ex)
            {
                AutoGasLib.Misc.DisplayErrorMsg("Could not set device date and time.", ex);
                return;
            }

            AutoGasLib.Misc.MsgBox("Successfully set device date and time. Please reboot the gas analyser.", MsgBoxStyle.Information);
        }

        #endregion

        // RPM Source
        private void btnRPMSet_Click(object sender, EventArgs e)
        {
            if (!IsDeviceConnected())
            {
                return;
            }

            // An index of -1 (nothing selected) matches no case and sends Battery, the default
            // below.
            int rSource = this.cbRpmSource.SelectedIndex;
            // Index 0 maps to Battery, the same as the default. Indices 1 to 3 pick the other
            // sources in the combo order set up by UpdateFormData.
            AutoGasLib.GTRpmType rType = AutoGasLib.GTRpmType.Battery;
            switch (rSource)
            {
                case 0:
                    {
                        // battery
                        rType = AutoGasLib.GTRpmType.Battery;
                        break;
                    }

                case 1:
                    {
                        // inductive pickup
                        rType = AutoGasLib.GTRpmType.InductivePickup;
                        break;
                    }

                case 2:
                    {
                        // accelerometer
                        rType = AutoGasLib.GTRpmType.Accelerometer;
                        break;
                    }

                case 3:
                    {
                        // OBD
                        rType = AutoGasLib.GTRpmType.OBD_Engine;
                        break;
                    }
            }

            try
            {
                // Setting RPMChannel sends the value to the meter. An exception is reported and
                // skips the success message.
                this.gasMeter.RPMChannel = rType;
            }
            catch (Exception ex)
            {
                AutoGasLib.Misc.DisplayErrorMsg("Could not set RPM source.", ex);
                return;
            }

            AutoGasLib.Misc.MsgBox("Successfully set RPM source.", MsgBoxStyle.Information);
        }
    }
}
