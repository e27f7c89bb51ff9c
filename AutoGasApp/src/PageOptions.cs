/*
 * Runs the options tab of the main form. The constructor copies control references from frmMainNew
 * and wires their events. onPageInit, or a switch between sub-tabs, fills the selected sub-tab
 * from the shared GasSettings object, and change handlers write edits back into that object and
 * set isChanged. Combo boxes and check boxes that are filled in code carry Tag "HALT" during the
 * fill, so their handlers return early and do not write back. SaveSettings copies the remaining
 * controls and saves; it runs on every sub-tab switch and from onPageClose, which then pushes
 * smoke options to the meter. Other handlers work on the connected meter directly: clock sync,
 * leak-test polling, and reading or writing the WiFi and TCP/IP settings of gGasMeter and, on
 * combo units, gGasMeter2.
 */
using AutoGasLib;
using EmissionsDb;
using GasLibVb;
using Microsoft.VisualBasic;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.IO.Ports;
using System.Timers;
using System.Windows.Forms;
using SimpleWifi;
using WebCamera;
using Timer = System.Timers.Timer;

namespace AutoGasApp
{
    /// <summary>
    /// One instance serves the options tab. It owns no controls of its own and keeps references to
    /// frmMainNew's controls, so every handler reads and writes state that lives on the main form.
    /// Settings are held in one GasSettings object shared with the form, and changes reach disk
    /// only when SaveSettings runs.
    /// </summary>
    public class PageOptions : MainPage
    {
        /// <summary>
        /// Host tab page. onPageResize stretches the options panel over it, and getTabPage and Page
        /// return it to callers.
        /// </summary>
        private TabPage tabPage;
        /// <summary>
        /// Owning form. It supplies the controls, settings, meters, databases and file dialogs.
        /// Most members dereference it without a null check; only Title, Page, getTitle and
        /// getTabPage never touch it.
        /// </summary>
        private frmMainNew mainForm;
        private string title;
        /// <summary>
        /// Cached settings object. It is null until onPageInit, onPageShow, applyRestrictions or a
        /// sub-tab switch fetches it from mainForm, which is why most change handlers test it for
        /// null before writing. SaveSettings uses its own local copy instead of this field.
        /// </summary>
        private GasSettings settings;
        private CGlobal globalMod;
        /// <summary>
        /// Passed to frmNewVehicle when an existing make, model or series is edited; the editor for
        /// a new vehicle gets true instead.
        /// </summary>
        private bool allowLimitsEdit;
        /// <summary>
        /// The control fields from here down are copied from mainForm in the constructor. They stay
        /// null when the page is built without a form, which is why onPageInit tests several of
        /// them before use.
        /// </summary>
        private ComboBox cbOptSmokUnit;
        private CheckBox ckOptSmokWeeklyCheck;
        private TextBox txtWCFilterOpacity;
        private TextBox txtWCFilterAbsorption;
        private Button btnOptSmokPair;
        private Button btnOptTestLimitEdit;
        private CheckBox chkOptTestLimitForce;
        private ListView lvOptTestLimits;
        /// <summary>
        /// Polls the leak-test status once a second. Each accepted leak-test request creates a new
        /// one, and the tick that sees the test finished disables it.
        /// </summary>
        private Timer leakTestTimer;
        private CheckBox chkOptTestEnableDieselGasTest;
        private ComboBox cbOptTestRespTimeInitIdle;
        private ComboBox cbOptTestRespTimeFastIdle;
        private ComboBox cbOptTestRespTimeIdle;
        private ComboBox cbOptTestPreludeTime;
        private Button btnObtGenDefaultSettings;
        private Button cbOptGenSyncTime;
        private Button cbOptGenLeakTest;
        private CheckBox chkOptVosaGasEnable;
        private CheckBox chkOptVosaSmokeEnable;
        private ComboBox cbOptVosaGasPort;
        private ComboBox cbOptVosaSmokePort;
        private CheckBox ckOptWebCam;
        private TextBox txtOptVTSName;
        private TextBox txtOptVTSNumber;
        private TextBox txtOptVTSAddr;
        private CheckBox ckOptReportVIN;
        private CheckBox ckOptReportYoM;
        private CheckBox ckOptReportBody;
        private CheckBox ckOptReportEngineCC;
        private CheckBox ckOptReportAfr;
        private CheckBox ckOptReportOilTemp;
        private CheckBox ckOptReportShowGraphs;
        private CheckBox ckOptReportShowGraphLimit;
        private CheckBox ckOptReportShowVts;
        private CheckBox ckOptReportShowCylinders;
        /// <summary>
        /// Appended directly to Misc.ApplicationRootPath(), so it carries a slash on both sides;
        /// file names are appended after it, giving root + "\certs\" + name.
        /// </summary>
        private const string SUBDIR_CERTS = @"\certs\";
        /// <summary>
        /// Static, so every instance shares one reference. Each access-point scan handler replaces
        /// it with a new Wifi object before calling GetAccessPoints.
        /// </summary>
        private static Wifi wifiNet = null;

        /// <summary>
        /// Stores the title and host page, then, when a form is given, copies control references
        /// and subscribes the handlers. Nothing else runs here; settings are loaded later by
        /// onPageInit, onPageShow or a sub-tab switch.
        /// </summary>
        public PageOptions(string title, frmMainNew main, TabPage tabPage)
        {
            this.title = title;
            this.tabPage = tabPage;
            mainForm = main;

            // All copying and wiring sits inside this guard, so with a null form the control
            // fields stay null and no handler is attached.
            if (main != null)
            {
                cbOptSmokUnit = main.cbOptSmokUnit;
                ckOptSmokWeeklyCheck = main.ckOptSmokWeeklyCheck;
                txtWCFilterOpacity = main.txtWCFilterOpacity;
                txtWCFilterAbsorption = main.txtWCFilterAbsorption;
                btnOptSmokPair = main.btnOptSmokPair;

                btnOptTestLimitEdit = main.btnOptTestLimitEdit;
                chkOptTestLimitForce = main.chkOptTestLimitForce;
                lvOptTestLimits = main.lvOptTestLimits;
                chkOptTestEnableDieselGasTest = main.chkOptTestEnableDieselGasTest;
                cbOptTestRespTimeInitIdle = main.cbOptTestRespTimeInitIdle;
                cbOptTestRespTimeFastIdle = main.cbOptTestRespTimeFastIdle;
                cbOptTestRespTimeIdle = main.cbOptTestRespTimeIdle;
                cbOptTestPreludeTime = main.cbOptTestPreludeTime;
                btnObtGenDefaultSettings = main.btnObtGenDefaultSettings;
                cbOptGenSyncTime = main.cbOptGenSyncTime;
                cbOptGenLeakTest = main.cbOptGenLeakTest;
                chkOptVosaGasEnable = main.chkOptVosaGasEnable;
                cbOptVosaGasPort = main.cbOptVosaGasPort;
                chkOptVosaSmokeEnable = main.chkOptVosaSmokeEnable;
                cbOptVosaSmokePort = main.cbOptVosaSmokePort;
                ckOptWebCam = main.ckOptWebCam;

                txtOptVTSName = main.txtOptVTSName;
                txtOptVTSNumber = main.txtOptVTSNumber;
                txtOptVTSAddr = main.txtOptVTSAddr;
                ckOptReportVIN = main.ckOptReportVIN;
                ckOptReportYoM = main.ckOptReportYoM;
                ckOptReportBody = main.ckOptReportBody;
                ckOptReportEngineCC = main.ckOptReportEngineCC;
                ckOptReportAfr = main.ckOptReportAfr;
                ckOptReportOilTemp = main.ckOptReportOilTemp;
                ckOptReportShowGraphs = main.ckOptReportShowGraphs;
                ckOptReportShowGraphLimit = main.ckOptReportShowGraphLimit;
                ckOptReportShowVts = main.ckOptReportShowVts;
                ckOptReportShowCylinders = main.ckOptReportShowCylinders;

                // Smoke-meter sub-tab: unit list, weekly-check box and reference-filter text. The
                // absorption box has no handler; txtWCFilterOpacity_TextChanged keeps it in step.
                cbOptSmokUnit.SelectedIndexChanged += cbOptSmokUnit_SelectedIndexChanged;
                ckOptSmokWeeklyCheck.CheckedChanged += ckOptSmokWeeklyCheck_CheckedChanged;
                txtWCFilterOpacity.TextChanged += txtWCFilterOpacity_TextChanged;

                btnOptTestLimitEdit = main.btnOptTestLimitEdit;
                chkOptTestLimitForce = main.chkOptTestLimitForce;
                lvOptTestLimits = main.lvOptTestLimits;

                // Test-parameter sub-tab: the limits editor, the force-limits box and four timing
                // lists, each list mapping its selected index to a number of seconds.
                btnOptTestLimitEdit.Click += btnOptTestLimitEdit_Click;
                chkOptTestLimitForce.CheckedChanged += chkOptTestLimitForce_CheckedChanged;
                cbOptTestRespTimeInitIdle.SelectedIndexChanged += cbOptTestRespTimeInitIdle_SelectedIndexChanged;
                cbOptTestRespTimeFastIdle.SelectedIndexChanged += cbOptTestRespTimeFastIdle_SelectedIndexChanged;
                cbOptTestRespTimeIdle.SelectedIndexChanged += cbOptTestRespTimeIdle_SelectedIndexChanged;
                cbOptTestPreludeTime.SelectedIndexChanged += cbOptTestPreludeTime_SelectedIndexChanged;
                lvOptTestLimits.DoubleClick += lvOptTestLimits_DoubleClick;
                // From here on several handlers are attached to main's controls directly rather
                // than through a field, so those controls are reached through mainForm inside the
                // handlers.
                main.btnObtGenTemplateFileTestBrowse.Click += btnTemplateFileTestBrowse_Click;
                btnObtGenDefaultSettings.Click += btnObtGenDefaultSettings_Click;
                cbOptGenSyncTime.Click += cbOptGenSyncTime_Click;
                cbOptGenLeakTest.Click += btnOptLeakTest_Click;
                ckOptWebCam.CheckedChanged += ckOptWebCam_CheckedChanged;
                txtOptVTSName.TextChanged += txtOptVTSName_TextChanged;
                txtOptVTSNumber.TextChanged += txtOptVTSNumber_TextChanged;
                txtOptVTSAddr.TextChanged += txtOptVTSAddr_TextChanged;
                main.btnOptExaminerAdd.Click += btnOptExaminerAdd_Click;
                main.btnOptExaminerEdit.Click += btnOptExaminerEdit_Click;
                main.btnOptExaminerDel.Click += btnOptExaminerDel_Click;
                main.lvOptExaminers.SelectedIndexChanged += lvOptExaminers_SelectedIndexChanged;
                main.lvOptExaminers.DoubleClick += lvOptExaminers_DoubleClick;
                // Vehicle tree and its context menu. Menu Opening decides which items show; the
                // click handlers resolve the selected node into make, model and series.
                main.menuVehicles.Opening += menuVehicles_Opening;
                main.mnuVehiclesAddNewMake.Click += mnuVehiclesAddNewMake_Click;
                main.mnuVehiclesAddNewModel.Click += mnuVehiclesAddNewModel_Click;
                main.mnuVehiclesAddNewSeries.Click += mnuVehiclesAddNewSeries_Click;
                main.mnuVehiclesDelete.Click += mnuVehiclesDelete_Click;
                main.mnuVehiclesEdit.Click += mnuVehiclesEdit_Click;
                main.mnuVehiclesProperties.Click += mnuVehiclesProperties_Click;
                main.tvOptVehicles.NodeMouseClick += tvOptVehicles_NodeMouseClick;
                main.tvOptVehicles.KeyUp += tvOptVehicles_KeyUp;
                main.tvOptVehicles.DoubleClick += tvOptVehicles_DoubleClick;
                // The Add and Delete buttons share the menu items' handlers, while the Edit button
                // opens the whole context menu at itself.
                main.btnOptVehiclesAdd.Click += mnuVehiclesAddNewMake_Click;
                main.btnOptVehiclesEdit.Click += btnOptVehiclesEdit_Click;
                main.btnOptVehiclesDel.Click += mnuVehiclesDelete_Click;
                main.btnOptUpdateVehicleDb.Click += btnOptUpdateVehicleDb_Click;
                // The caption takes its wording from Config.GetFastIdleTitle(), so it follows
                // whatever name the build gives the fast idle test.
                main.chkOptTestPerform2ndFastIdle.Text = "Perform 2nd " + Config.GetFastIdleTitle() + " Test";
                ckOptReportYoM.CheckedChanged += ckOptReportYoM_CheckedChanged;
                ckOptReportBody.CheckedChanged += ckOptReportBody_CheckedChanged;
                ckOptReportEngineCC.CheckedChanged += ckOptReportEngineCC_CheckedChanged;
                ckOptReportAfr.CheckedChanged += ckOptReportAfr_CheckedChanged;
                ckOptReportShowCylinders.CheckedChanged += ckOptReportShowCylinders_CheckedChanged;
                // Certificate files: one button copies files into the certs folder, the other runs
                // the installer found there.
                main.btnOptMTSKeysBrowse.Click += btnOptMTSKeysBrowse_Click;
                main.btnOptMTSKeysInstall.Click += btnOptMTSKeysInstall_Click;
                
                // First meter's WiFi form: mode list, SSID box, advanced toggle and the four
                // action buttons.
                main.cbWCWiFiMode.SelectedIndexChanged += cbWCWiFiMode_SelectedIndexChanged;
                main.cbWCSSID.Click += cbWCSSID_Click;
                main.chkWCAdvancedS.CheckedChanged += chkWCAdvancedS_CheckedChanged;
                
                main.btnWCResetDefault.Click += btnWCResetDefault_Click;
                main.btnWCSave.Click += btnWCSave_Click;
                main.btnWCCancel.Click += btnWCCancel_Click;
                main.btnWCRestart.Click += btnWCRestart_Click;
                
                // Every octet box of address, mask and gateway validates itself on TextChanged and
                // selects its text on Leave.
                main.IP1.TextChanged += IP1_TextChanged;
                main.IP2.TextChanged += IP2_TextChanged;
                main.IP3.TextChanged += IP3_TextChanged;
                main.IP4.TextChanged += IP4_TextChanged;
                main.Mask1.TextChanged += Mask1_TextChanged;
                main.Mask2.TextChanged += Mask2_TextChanged;
                main.Mask3.TextChanged += Mask3_TextChanged;
                main.Mask4.TextChanged += Mask4_TextChanged;
                main.GW1.TextChanged += GW1_TextChanged;
                main.GW2.TextChanged += GW2_TextChanged;
                main.GW3.TextChanged += GW3_TextChanged;
                main.GW4.TextChanged += GW4_TextChanged;
                
                main.IP1.Leave += IP1_Leave;
                main.IP2.Leave += IP2_Leave;
                main.IP3.Leave += IP3_Leave;
                main.IP4.Leave += IP4_Leave;
                main.Mask1.Leave += Mask1_Leave;
                main.Mask2.Leave += Mask2_Leave;
                main.Mask3.Leave += Mask3_Leave;
                main.Mask4.Leave += Mask4_Leave;
                main.GW1.Leave += GW1_Leave;
                main.GW2.Leave += GW2_Leave;
                main.GW3.Leave += GW3_Leave;
                main.GW4.Leave += GW4_Leave;
                
                // Second meter's WiFi form, wired the same way with the Smoke-prefixed controls.
                main.cbSmokeWiFiMode.SelectedIndexChanged += cbSmokeWiFiMode_SelectedIndexChanged;
                main.cbSmokeSSID.Click += cbSmokeSSID_Click;
                main.chkSmokeAdvancedS.CheckedChanged += chkSmokeAdvancedS_CheckedChanged;
                
                main.btnSmokeWiFiDefault.Click += btnSmokeResetDefault_Click;
                main.btnSmokeWiFiSave.Click += btnSmokeSave_Click;
                main.btnSmokeWiFiReload.Click += btnSmokeReload_Click;
                main.btnSmokeWiFiRestart.Click += btnSmokeRestart_Click;
                
                main.SmokeIP1.TextChanged += SmokeIP1_TextChanged;
                main.SmokeIP2.TextChanged += SmokeIP2_TextChanged;
                main.SmokeIP3.TextChanged += SmokeIP3_TextChanged;
                main.SmokeIP4.TextChanged += SmokeIP4_TextChanged;
                main.SmokeMask1.TextChanged += SmokeMask1_TextChanged;
                main.SmokeMask2.TextChanged += SmokeMask2_TextChanged;
                main.SmokeMask3.TextChanged += SmokeMask3_TextChanged;
                main.SmokeMask4.TextChanged += SmokeMask4_TextChanged;
                main.SmokeGW1.TextChanged += SmokeGW1_TextChanged;
                main.SmokeGW2.TextChanged += SmokeGW2_TextChanged;
                main.SmokeGW3.TextChanged += SmokeGW3_TextChanged;
                main.SmokeGW4.TextChanged += SmokeGW4_TextChanged;

                main.SmokeIP1.Leave += SmokeIP1_Leave;
                main.SmokeIP2.Leave += SmokeIP2_Leave;
                main.SmokeIP3.Leave += SmokeIP3_Leave;
                main.SmokeIP4.Leave += SmokeIP4_Leave;
                main.SmokeMask1.Leave += SmokeMask1_Leave;
                main.SmokeMask2.Leave += SmokeMask2_Leave;
                main.SmokeMask3.Leave += SmokeMask3_Leave;
                main.SmokeMask4.Leave += SmokeMask4_Leave;
                main.SmokeGW1.Leave += SmokeGW1_Leave;
                main.SmokeGW2.Leave += SmokeGW2_Leave;
                main.SmokeGW3.Leave += SmokeGW3_Leave;
                main.SmokeGW4.Leave += SmokeGW4_Leave;
                
                // A sub-tab switch reloads the chosen sub-tab and then saves the settings.
                main.tabsOption.SelectedIndexChanged += tabsOption_SelectedIndexChanged;
            }
        }

        /// <summary>
        /// Sets the meter's clock to the PC's time of day while keeping the meter's own date, then
        /// asks the user to reboot the device.
        /// </summary>
        private void cbOptGenSyncTime_Click(object sender, EventArgs e)
        {
            CGasMeter meter = mainForm.getMeter();
            // A meter object that reports not connected is treated exactly like no meter at all.
            if (meter != null && meter.IsConnected() == false)
                meter = null;
            if (meter == null)
            {
                Misc.DisplayErrorMsg("No device is connected. Please connect to a device first.");
                return;
            }
            DateTime devTime = meter.DeviceDateTime;
            DateTime sysTime = DateTime.Now;
            // Date from the device, time from the PC. A device showing 08:00:00 with the PC at
            // 14:30:05 becomes the device's same day at 14:30:05. Near midnight the two clocks can
            // be on different days; the device keeps its own date in every case.
            DateTime newTime = new DateTime(devTime.Year, devTime.Month, devTime.Day,
                sysTime.Hour, sysTime.Minute, sysTime.Second);

            try
            {
                // Any exception thrown by this assignment is reported by the catch below, and the
                // success message is then skipped.
                meter.DeviceDateTime = newTime;
                Misc.DisplayInfoMsg("Successfully synchronised time to: " + newTime.ToLongTimeString() + ". Please reboot the device.");
            }
            catch (Exception ex)
            {
                Misc.DisplayErrorMsg("Could not set time.", ex);
            }
        }

        /// <summary>
        /// Resets many settings to fixed values, but only on the AU build and once settings has
        /// been loaded. The closing message appears in every case, including when nothing was
        /// reset.
        /// </summary>
        private void btnObtGenDefaultSettings_Click(object sender, EventArgs e)
        {
            if (Config.IsBuildAU() && settings != null)
            {
                settings.co3decimal = true;
                settings.coAsPpm = true;
                settings.connectionType = Channels.COM;
                settings.forceDefaultLimits = true;
                settings.webcamEnabled = false;
                settings.reportShowAfr = false;
                settings.reportShowBody = false;
                settings.reportShowEngineCc = false;
                settings.reportShowGraphs = true;
                settings.reportShowLambda = true;
                settings.reportShowLimitOnGraph = false;
                settings.reportShowOilTemp = false;
                settings.reportShowVin = false;
                settings.reportShowVts = false;
                settings.reportShowYearOfManufacture = false;
                // 37 becomes the weekly-check reference filter opacity; the smoke sub-tab shows it
                // together with its absorption equivalent.
                settings.smokeRefFilter = 37;
                settings.testConditions.loadDefaults();
                settings.testMethod = GTMethod.AustralianBasic;
                settings.testMethodLoading = GTMethodOfLoading.TorqueStall;
                settings.testMethodSampling = GTMethodOfSampling.Direct;
                settings.testParamPerform2ndFastIdle = false;
                // 30 seconds, which onPageInit shows as index 3 of the prelude list.
                settings.testParamPreludeTime = 30;
                settings.testParamSkipFirstIdleTest = false;
                settings.testParamSkipOilTempCheck = true;
                settings.testRegoType = GTRegoType.PlantNumber;
                settings.testResponseTimeInitIdle = 15;
                settings.testResponseTimeFastIdle = 15;
                settings.testResponseTimeIdle = 15;
                settings.unitOdometer = OdometerUnit.OdometerUnit_EngineHours;
                settings.units = UnitType.Celsius;
                settings.unitSmoke = SmokeUnit.SmokeUnitOpacity;
                settings.VosaGasEnabled = false;
                settings.VosaSmokeEnabled = false;
                // Saves at once instead of waiting for a tab switch or page close.
                settings.isChanged = true;
                settings.SaveSettings();
                // Refills the controls of the current sub-tab from the new values, then re-applies
                // the build's tab restrictions.
                onPageInit();
                onPageShow();
            }
            Misc.MsgBox("Settings have been loaded to default values.", MsgBoxStyle.Information);
        }

        /// <summary>
        /// Asks the meter to start a leak test and, when it is accepted, polls for completion with
        /// a one-second timer; any other outcome ends in a single error message.
        /// </summary>
        private void btnOptLeakTest_Click(object sender, EventArgs e)
        {
            CGasMeter meter = mainForm.getMeter();
            if (meter != null && meter.IsConnected() == false)
                meter = null;
            if (meter == null)
            {
                Misc.DisplayErrorMsg("No device is connected. Please connect to a device first.");
                return;
            }

            // sent stays false when the request throws. The exception is swallowed and ends in the
            // same error message as a code other than Accepted.
            bool sent = false;
            GasCode code = default(GasCode);
            try
            {
                code = meter.ReqPerformLeakTest();
                sent = true;
            }
            catch
            {
            }

            if (sent && code == GasCode.Accepted)
            {
                // The prompt is modal, so polling starts only after the user has closed it.
                Misc.MsgBox("Plug leak-check stopper onto gas sampling probe.\nHold it shut until further prompt (up to 40 seconds).", MsgBoxStyle.Information);
                globalMod = mainForm.getGlobalModule();
                // A new timer per accepted request. AutoReset keeps it firing every 1000 ms until
                // a tick disables it.
                leakTestTimer = new Timer();
                leakTestTimer.Interval = 1000;
                // System.Timers.Timer raises Elapsed on a thread-pool thread, not on the UI
                // thread.
                leakTestTimer.Elapsed += onLeakTestTimedEvent;
                leakTestTimer.AutoReset = true;
                leakTestTimer.Enabled = true;
                return;
            }
            Misc.MsgBox("An error occurred while issuing leak test command.", MsgBoxStyle.Critical);
        }

        /// <summary>
        /// Tick handler. While the meter still reports a leak test running, a tick does nothing;
        /// the first tick that sees it stopped disables the timer and reports pass or fail from
        /// LeakTest_Err.
        /// </summary>
        private void onLeakTestTimedEvent(Object source, ElapsedEventArgs e)
        {
            // This reads the globalMod field, which btnOptLeakTest_Click, SaveSettings and the WiFi
            // handlers assign. The locals in onPageInit and tabsOption_SelectedIndexChanged do not
            // assign it. While the field is null, each tick does nothing.
            if (globalMod != null)
            {
                CGasMeter meter = globalMod.gGasMeter;
                // GasStatus.LeakTest turning false is the only completion signal this handler
                // checks.
                if (meter.GasStatus.LeakTest == false)
                {
                    // Disabled before the message box, because the box blocks this thread while
                    // AutoReset would keep raising ticks that report the same result again.
                    leakTestTimer.Enabled = false;
                    if (meter.GasErrors.LeakTest_Err)
                        Misc.MsgBox("Leak test has failed. Please run it again.", MsgBoxStyle.Critical);
                    else
                        Misc.MsgBox("Leak test has passed.", MsgBoxStyle.Information);
                }
            }
        }

        private void lvOptTestLimits_DoubleClick(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// Maps the chosen index to seconds: 0 to 7 give 15, 20, 25, 30, 45, 60, 90 and 120, and
        /// anything else gives 15. Choosing index 4 stores 45.
        /// </summary>
        private void cbOptTestRespTimeInitIdle_SelectedIndexChanged(object sender, EventArgs e)
        {
            cbOptTestRespTimeInitIdle = mainForm.cbOptTestRespTimeInitIdle;
            // Tag is "HALT" while onPageInit or a sub-tab switch fills the list; returning here
            // keeps Items.Clear and the index assignment of that fill from writing a value back.
            if (cbOptTestRespTimeInitIdle.Tag != null)
                return;
            if (settings != null)
            {
                switch (cbOptTestRespTimeInitIdle.SelectedIndex)
                {
                    case 0:
                        settings.testResponseTimeInitIdle = 15;
                        break;
                    case 1:
                        settings.testResponseTimeInitIdle = 20;
                        break;
                    case 2:
                        settings.testResponseTimeInitIdle = 25;
                        break;
                    case 3:
                        settings.testResponseTimeInitIdle = 30;
                        break;
                    case 4:
                        settings.testResponseTimeInitIdle = 45;
                        break;
                    case 5:
                        settings.testResponseTimeInitIdle = 60;
                        break;
                    case 6:
                        settings.testResponseTimeInitIdle = 90;
                        break;
                    case 7:
                        settings.testResponseTimeInitIdle = 120;
                        break;
                    // Any other index, including -1 when nothing is selected, stores 15 seconds.
                    default:
                        settings.testResponseTimeInitIdle = 15;
                        break;
                }

                // Marks settings as changed; the value reaches disk when SaveSettings runs on a
                // sub-tab switch or on page close.
                settings.isChanged = true;
            }
        }

        /// <summary>
        /// Same index-to-seconds table as the initial idle list, stored in
        /// testResponseTimeFastIdle. Index 7 stores 120.
        /// </summary>
        private void cbOptTestRespTimeFastIdle_SelectedIndexChanged(object sender, EventArgs e)
        {
            cbOptTestRespTimeFastIdle = mainForm.cbOptTestRespTimeFastIdle;
            // Same Tag guard as the initial idle list, set by the fill in onPageInit and on
            // sub-tab switches.
            if (cbOptTestRespTimeFastIdle.Tag != null)
                return;
            if (settings != null)
            {
                switch (cbOptTestRespTimeFastIdle.SelectedIndex)
                {
                    case 0:
                        settings.testResponseTimeFastIdle = 15;
                        break;
                    case 1:
                        settings.testResponseTimeFastIdle = 20;
                        break;
                    case 2:
                        settings.testResponseTimeFastIdle = 25;
                        break;
                    case 3:
                        settings.testResponseTimeFastIdle = 30;
                        break;
                    case 4:
                        settings.testResponseTimeFastIdle = 45;
                        break;
                    case 5:
                        settings.testResponseTimeFastIdle = 60;
                        break;
                    case 6:
                        settings.testResponseTimeFastIdle = 90;
                        break;
                    case 7:
                        settings.testResponseTimeFastIdle = 120;
                        break;
                    // Unlisted indices, including -1, fall back to 15 seconds here too.
                    default:
                        settings.testResponseTimeFastIdle = 15;
                        break;
                }

                settings.isChanged = true;
            }
        }

        /// <summary>
        /// Same table again, for testResponseTimeIdle. Index 2 stores 25.
        /// </summary>
        private void cbOptTestRespTimeIdle_SelectedIndexChanged(object sender, EventArgs e)
        {
            cbOptTestRespTimeIdle = mainForm.cbOptTestRespTimeIdle;
            // Same Tag guard as the other timing lists.
            if (cbOptTestRespTimeIdle.Tag != null)
                return;
            if (settings != null)
            {
                switch (cbOptTestRespTimeIdle.SelectedIndex)
                {
                    case 0:
                        settings.testResponseTimeIdle = 15;
                        break;
                    case 1:
                        settings.testResponseTimeIdle = 20;
                        break;
                    case 2:
                        settings.testResponseTimeIdle = 25;
                        break;
                    case 3:
                        settings.testResponseTimeIdle = 30;
                        break;
                    case 4:
                        settings.testResponseTimeIdle = 45;
                        break;
                    case 5:
                        settings.testResponseTimeIdle = 60;
                        break;
                    case 6:
                        settings.testResponseTimeIdle = 90;
                        break;
                    case 7:
                        settings.testResponseTimeIdle = 120;
                        break;
                    default:
                        settings.testResponseTimeIdle = 15;
                        break;
                }

                settings.isChanged = true;
            }
        }

        /// <summary>
        /// The prelude table runs from 15 to 50 in steps of 5, so the stored value is index × 5 +
        /// 15: index 3 stores 30 and index 7 stores 50.
        /// </summary>
        private void cbOptTestPreludeTime_SelectedIndexChanged(object sender, EventArgs e)
        {
            cbOptTestPreludeTime = mainForm.cbOptTestPreludeTime;
            // Same Tag guard as the other timing lists.
            if (cbOptTestPreludeTime.Tag != null)
                return;
            if (settings != null)
            {
                // There is no default case: an index outside 0 to 7 leaves testParamPreludeTime as
                // it was, while isChanged is still set below.
                switch (cbOptTestPreludeTime.SelectedIndex)
                {
                    case 0:
                        settings.testParamPreludeTime = 15;
                        break;
                    case 1:
                        settings.testParamPreludeTime = 20;
                        break;
                    case 2:
                        settings.testParamPreludeTime = 25;
                        break;
                    case 3:
                        settings.testParamPreludeTime = 30;
                        break;
                    case 4:
                        settings.testParamPreludeTime = 35;
                        break;
                    case 5:
                        settings.testParamPreludeTime = 40;
                        break;
                    case 6:
                        settings.testParamPreludeTime = 45;
                        break;
                    case 7:
                        settings.testParamPreludeTime = 50;
                        break;
                }

                settings.isChanged = true;
            }
        }

        /// <summary>
        /// Stores the force-default-limits flag. onPageInit assigns Checked without setting Tag, so
        /// loading the test-parameter sub-tab runs this handler and stores the same value back,
        /// setting isChanged.
        /// </summary>
        private void chkOptTestLimitForce_CheckedChanged(object sender, EventArgs e)
        {
            if (chkOptTestLimitForce.Tag != null)
                return;
            if (settings != null)
            {
                settings.forceDefaultLimits = chkOptTestLimitForce.Checked;
                settings.isChanged = true;
            }
        }

        /// <summary>
        /// Opens the limits editor for the row selected in the limits list, or for no particular
        /// limit.
        /// </summary>
        private void btnOptTestLimitEdit_Click(object sender, EventArgs e)
        {
            EditLimits();
        }

        /// <summary>
        /// Opens frmEditLimits on settings.testConditions, passing the first selected row's title,
        /// such as "CO" or "RPM (Min)", as the limit to start with, or null when no row is
        /// selected.
        /// </summary>
        private void EditLimits()
        {
            // Does nothing until settings has been loaded.
            if (settings == null)
                return;

            if (settings.testConditions != null)
            {
                string whichLimit = null;
                ListView.SelectedListViewItemCollection selectedItems = lvOptTestLimits.SelectedItems;
                if (selectedItems != null)
                {
                    if (selectedItems.Count > 0)
                    {
                        whichLimit = selectedItems[0].Text;
                    }
                }
                // On OK the list is rebuilt from settings.testConditions and settings is marked
                // changed; any other result leaves this page's state as it was.
                frmEditLimits edit = new frmEditLimits(settings, settings.testConditions, whichLimit);
                edit.ShowDialog();
                if (edit.getResult() == DialogResult.OK)
                {
                    ShowConditions(settings.testConditions);
                    settings.isChanged = true;
                }
            }
        }

        /// <summary>
        /// Stores the weekly-check flag and makes the reference-filter box editable only while the
        /// flag is on.
        /// </summary>
        private void ckOptSmokWeeklyCheck_CheckedChanged(object sender, EventArgs e)
        {
            // onPageInit sets Tag around its fill of this box, so loading the smoke sub-tab does
            // not write the flag back.
            if (ckOptSmokWeeklyCheck.Tag != null)
                return;
            if (settings != null)
            {
                settings.weeklyCheck = ckOptSmokWeeklyCheck.Checked;
                settings.isChanged = true;
                // onPageInit applies the same enabled rule when it loads the sub-tab.
                txtWCFilterOpacity.Enabled = ckOptSmokWeeklyCheck.Checked;
            }
        }

        /// <summary>
        /// Parses the filter opacity as the user types and keeps the absorption box in step with
        /// the stored value.
        /// </summary>
        private void txtWCFilterOpacity_TextChanged(object sender, EventArgs e)
        {
            // Focused filters out changes made in code, such as onPageInit filling the box; an
            // empty box is left alone so the user can clear it and type again.
            if (txtWCFilterOpacity.Focused && txtWCFilterOpacity.TextLength > 0)
            {
                float val = 0;
                // Accepts 0 up to but not including 100: "99.5" is stored, while "100" or "abc" is
                // rejected. Because this runs on every keystroke, an intermediate text that does
                // not parse, such as a lone ".", is rejected at once.
                if (float.TryParse(txtWCFilterOpacity.Text, out val) && val >= 0 && val < 100)
                {
                    settings.smokeRefFilter = val;
                    // Absorption is derived from the stored opacity with Opacity.ToAbsorption and
                    // Units.EOPL_215_UNFILTERED, the same conversion the smoke sub-tab uses when
                    // it loads.
                    txtWCFilterAbsorption.Text = new Opacity(settings.smokeRefFilter).ToAbsorption(Units.EOPL_215_UNFILTERED).ToString();
                    return;
                }
                Misc.DisplayErrorMsg("Invalid filter value: " + txtWCFilterOpacity.Text);
                // Restores the last accepted value. The box still has focus, so this raises
                // TextChanged again, which parses the restored text and stores it unchanged.
                txtWCFilterOpacity.Text = settings.smokeRefFilter.ToString();
            }
        }

        /// <summary>
        /// Index 0 stores opacity and any other index absorption, matching the order in which
        /// onPageInit adds "Opacity (%)" and "Absorption (m⁻¹)".
        /// </summary>
        private void cbOptSmokUnit_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Tag is set by the fill in onPageInit, so loading the sub-tab does not write the unit
            // back.
            if (cbOptSmokUnit.Tag != null)
                return;
            if (settings != null)
            {
                if (cbOptSmokUnit.SelectedIndex == 0)
                    settings.unitSmoke = SmokeUnit.SmokeUnitOpacity;
                else
                    settings.unitSmoke = SmokeUnit.SmokeUnitAbsorp;
                settings.isChanged = true;
            }
        }
        
        /// <summary>
        /// Opens the vehicle context menu at the Edit button's top-left corner;
        /// menuVehicles_Opening then decides which items appear for the selected node.
        /// </summary>
        private void btnOptVehiclesEdit_Click(object sender, EventArgs e)
        {
            if (mainForm != null)
                mainForm.menuVehicles.Show(mainForm.btnOptVehiclesEdit, new Point(0, 0));
        }

        /// <summary>
        /// Rebuilds the limits list. RPM min, RPM max and oil-temperature min are always shown; CO,
        /// HC, NOx and lambda rows are added for gas-analyser or combo units, so a smoke-only unit
        /// shows 3 rows and a gas unit 7.
        /// </summary>
        private void ShowConditions(TestCondition c)
        {
            lvOptTestLimits.Items.Clear();

            AddConditionItem("RPM (Min)", c.idle.Rpm, c.fastIdle.Rpm, GTLimit.MINTYPE);
            AddConditionItem("RPM (Max)", c.idle.Rpm, c.fastIdle.Rpm, GTLimit.MAXTYPE);
            // settings is read here without a null check, so it must already be loaded; both
            // callers fetch it first.
            if (settings.isGasAnalyser || settings.isCombo)
            {
                AddConditionItem("CO", c.idle.Co, c.fastIdle.Co, GTLimit.MAXTYPE);
                AddConditionItem("HC", c.idle.Hc, c.fastIdle.Hc, GTLimit.MAXTYPE);
                AddConditionItem("NOx", c.idle.Nox, c.fastIdle.Nox, GTLimit.MAXTYPE);
                AddConditionItem("Lambda (max)", c.idle.Lambda, c.fastIdle.Lambda, GTLimit.MAXTYPE);
            }
            AddConditionItem("Oil Temperature (min)", c.idle.Oil, c.fastIdle.Oil, GTLimit.MINTYPE);
        }

        /// <summary>
        /// Adds one row with three columns: title, idle limit and fast-idle limit, each printed
        /// from the min or max limit as type selects, after converting units to match the display
        /// settings.
        /// </summary>
        private void AddConditionItem(string title, GTLimit idle, GTLimit fastidle, int type)
        {
            // The unit test looks only at idle.type and converts both limits, so the idle and
            // fast-idle limits of one row are expected to measure the same field.
            if (idle.type == GasFields.CO && settings.coAsPpm)
            {
                // CO limits are shown in ppm when coAsPpm is set; the converted limits replace the
                // locals for display only.
                idle = GTLimit.NewCoToCoPPM(idle);
                fastidle = GTLimit.NewCoToCoPPM(fastidle);
            }
            else if (idle.type == GasFields.SMOKEOPACITY && settings.unitSmoke == SmokeUnit.SmokeUnitAbsorp)
            {
                // Smoke-opacity limits switch to absorption when absorption is the chosen smoke
                // unit.
                idle = GTLimit.NewOpacityToAbsorp(idle);
                fastidle = GTLimit.NewOpacityToAbsorp(fastidle);
            }

            string sIdle, sFastIdle;
            // MINTYPE prints MinLimit; any other type prints MaxLimit, so a caller passing MAXTYPE
            // or another value gets the maximum.
            if (type == GTLimit.MINTYPE)
            {
                sIdle = idle.PrintValue(idle.MinLimit, true);
                sFastIdle = fastidle.PrintValue(fastidle.MinLimit, true);
            }
            else
            {
                sIdle = idle.PrintValue(idle.MaxLimit, true);
                sFastIdle = fastidle.PrintValue(fastidle.MaxLimit, true);
            }
            // The title becomes column 0; EditLimits later reads it back from the first selected
            // row to name the limit to edit.
            ListViewItem item = new ListViewItem(title);
            item.SubItems.Add(sIdle);
            item.SubItems.Add(sFastIdle);
            lvOptTestLimits.Items.Add(item);
        }

        /// <summary>
        /// Fills the combo with the current camera names and selects the one matching selected,
        /// compared case-insensitively after trimming the saved name. With no match the last camera
        /// is selected, and with no cameras nothing is.
        /// </summary>
        private void LoadWebcams(ComboBox listbox, string selected)
        {
            List<WebcamDevice> cameras = WebcamDevice.GetDevices();
            // A null saved name is treated as empty, which can only match a camera whose name is
            // empty.
            if (selected == null)
                selected = "";
            selected = selected.Trim();

            listbox.Items.Clear();
            int selInx = -1;
            for (int i = 0; i < cameras.Count; i++)
            {
                string fns = cameras[i].Name;
                listbox.Items.Add(fns);
                if (fns.ToUpper() == selected.ToUpper())
                    selInx = i;
            }
            // Fallback example: cameras "A" and "B" with a saved name "C" select "B" at index 1.
            // With no cameras Count - 1 is -1, and the next test skips the assignment.
            if (selInx == -1)
                selInx = listbox.Items.Count - 1;
            if (selInx != -1)
                listbox.SelectedIndex = selInx;
        }

        /// <summary>
        /// The Delete key removes the selected node after the confirmation in VehDelSelectedNode.
        /// </summary>
        private void tvOptVehicles_KeyUp(object sender, KeyEventArgs e)
        {
            if (e.KeyCode == Keys.Delete)
            {
                TreeView view = mainForm.tvOptVehicles;
                if (view.SelectedNode != null)
                    VehDelSelectedNode();
            }
        }

        /// <summary>
        /// Double-click opens the editor only for series nodes (image index 2); on a make or model
        /// node it does nothing.
        /// </summary>
        private void tvOptVehicles_DoubleClick(object sender, EventArgs e)
        {
            TreeNode node = VehGetSelectedNode();
            if (node == null)
                return;
            if (node.ImageIndex == 2)
                VehEditSelectedNode();
        }

        /// <summary>
        /// Returns the tree's selected node, or null when there is no form or no selection.
        /// VehEditSelectedNode treats null as a request to add a new vehicle.
        /// </summary>
        private TreeNode VehGetSelectedNode()
        {
            if (mainForm == null)
                return null;
            TreeView view = mainForm.tvOptVehicles;
            if (view.SelectedNode == null)
                return null;
            return view.SelectedNode;
        }

        /// <summary>
        /// Chooses the visible menu items from the selected node's level. Image index 0 is a make,
        /// 1 a model and 2 a series; the lookups in the other vehicle handlers make the same
        /// assumption about parents and grandparents.
        /// </summary>
        private void menuVehicles_Opening(object sender, CancelEventArgs e)
        {
            // With an empty tree only Add Make is offered and the menu always opens.
            if (mainForm != null && mainForm.tvOptVehicles.Nodes.Count == 0)
            {
                mainForm.mnuVehiclesAddNewMake.Visible = true;
                mainForm.mnuVehiclesAddNewModel.Visible = false;
                mainForm.mnuVehiclesAddNewSeries.Visible = false;
                mainForm.mnuVehiclesProperties.Visible = false;
                mainForm.mnuVehiclesEdit.Visible = false;
                mainForm.mnuVehiclesDelete.Visible = false;
                e.Cancel = false;
                return;
            }

            // With nodes present but none selected, the menu does not open at all.
            TreeNode node = VehGetSelectedNode();
            if (node == null)
            {
                e.Cancel = true;
                return;
            }

            // Make node: add a model or delete the make.
            if (node.ImageIndex == 0)
            {
                mainForm.mnuVehiclesAddNewMake.Visible = false;
                mainForm.mnuVehiclesAddNewModel.Visible = true;
                mainForm.mnuVehiclesAddNewSeries.Visible = false;
                mainForm.mnuVehiclesProperties.Visible = false;
                mainForm.mnuVehiclesEdit.Visible = false;
                mainForm.mnuVehiclesDelete.Visible = true;
            }
            else if (node.ImageIndex == 1 || node.ImageIndex == 2)
            {
                mainForm.mnuVehiclesAddNewMake.Visible = false;
                mainForm.mnuVehiclesAddNewModel.Visible = false;
                if (node.ImageIndex == 1)
                    mainForm.mnuVehiclesAddNewSeries.Visible = true;
                else
                    mainForm.mnuVehiclesAddNewSeries.Visible = false;
                mainForm.mnuVehiclesEdit.Visible = false;
                mainForm.mnuVehiclesDelete.Visible = true;
                if (node.ImageIndex == 2)
                    mainForm.mnuVehiclesProperties.Visible = true;
                else
                    mainForm.mnuVehiclesProperties.Visible = false;
            }
        }

        /// <summary>
        /// Opens the vehicle editor through VehEditSelectedNode and then rebuilds the tree. With no
        /// selection that is a blank editor for a new vehicle; with a node selected it is the
        /// editor for that node.
        /// </summary>
        private void mnuVehiclesAddNewMake_Click(object sender, EventArgs e)
        {
            if (mainForm == null)
                return;
            EmissionsDatabase db = mainForm.getEmissionDb();
            TreeView view = mainForm.tvOptVehicles;
            // The editor opens only when the emissions database is available.
            if (db != null)
            {
                VehEditSelectedNode();
                displayVehicles();
            }
        }

        /// <summary>
        /// Resolves the make from the selected node at any level (the node itself, its parent or
        /// its grandparent) only to check that it exists; the editor is then opened through
        /// VehEditSelectedNode for the selected node.
        /// </summary>
        private void mnuVehiclesAddNewModel_Click(object sender, EventArgs e)
        {
            if (mainForm == null)
                return;
            EmissionsDatabase db = mainForm.getEmissionDb();
            TreeView view = mainForm.tvOptVehicles;
            if (view.SelectedNode == null)
                return;

            if (db != null)
            {
                VehicleMake make = null;
                if (view.SelectedNode.ImageIndex == 0)
                    make = db.findMake(view.SelectedNode.Text);
                else if (view.SelectedNode.ImageIndex == 1)
                    make = db.findMake(view.SelectedNode.Parent.Text);
                else
                    make = db.findMake(view.SelectedNode.Parent.Parent.Text);

                if (make != null)
                {
                    VehEditSelectedNode();
                    displayVehicles();
                }
            }
        }

        /// <summary>
        /// Needs a model or series node; on a make node it returns. Make and model are looked up by
        /// node text and both must exist before the editor opens through VehEditSelectedNode.
        /// </summary>
        private void mnuVehiclesAddNewSeries_Click(object sender, EventArgs e)
        {
            if (mainForm == null)
                return;
            EmissionsDatabase db = mainForm.getEmissionDb();
            TreeView view = mainForm.tvOptVehicles;
            if (view.SelectedNode == null)
                return;

            if (db != null)
            {
                VehicleMake make = null;
                VehicleModel model = null;

                if (view.SelectedNode.ImageIndex == 0)
                    return;
                else if (view.SelectedNode.ImageIndex == 1)
                {
                    make = db.findMake(view.SelectedNode.Parent.Text);
                    model = db.findModel(make, view.SelectedNode.Text);
                }
                else
                {
                    make = db.findMake(view.SelectedNode.Parent.Parent.Text);
                    model = db.findModel(make, view.SelectedNode.Parent.Text);
                }

                if (make != null && model != null)
                {
                    VehEditSelectedNode();
                    displayVehicles();
                }
            }
        }

        /// <summary>
        /// Edit and Properties both open the editor for the selected node.
        /// </summary>
        private void mnuVehiclesEdit_Click(object sender, EventArgs e)
        {
            VehEditSelectedNode();
        }

        private void mnuVehiclesDelete_Click(object sender, EventArgs e)
        {
            VehDelSelectedNode();
        }

        /// <summary>
        /// With nothing selected, opens frmNewVehicle empty and returns. Otherwise it looks up the
        /// make, model and series named by the node and its ancestors, opens the editor on them
        /// and, on OK, copies the edited titles back onto the tree.
        /// </summary>
        private void VehEditSelectedNode()
        {
            EmissionsDatabase db;
            VehicleMake make = null;
            VehicleModel model = null;
            VehicleSeries series = null;
            DialogResult result;
            TreeNode node = VehGetSelectedNode();

            if (node == null)
            {
                // All three vehicle arguments are still null here and limit editing is passed as
                // true. The tree is not rebuilt by this branch; the Add handlers call
                // displayVehicles after it.
                frmNewVehicle dlg = new frmNewVehicle(settings, make, model, series, true, mainForm);
                dlg.ShowDialog();
                return;
            }
            
            // Lookups go by node text, so tree texts must match the database titles. A make that
            // is not found leaves make null, and the editor is skipped.
            db = mainForm.getEmissionDb();
            switch (node.ImageIndex)
            {
                case 0:
                    make = db.findMake(node.Text);
                    break;
                case 1:
                    make = db.findMake(node.Parent.Text);
                    model = db.findModel(make, node.Text);
                    break;
                case 2:
                    make = db.findMake(node.Parent.Parent.Text);
                    model = db.findModel(make, node.Parent.Text);
                    series = db.findSeries(model, node.Text);
                    break;
            }
            if (make != null)
            {
                // Editing an existing entry passes the allowLimitsEdit field rather than true.
                frmNewVehicle dlg = new frmNewVehicle(settings, make, model, series, allowLimitsEdit, mainForm);
                result = dlg.ShowDialog();
                if (result == DialogResult.OK)
                {
                    // Titles are copied back from the objects after the dialog, so a renamed make,
                    // model or series shows without rebuilding the tree; each rename also sets
                    // RequireSave on the database.
                    switch (node.ImageIndex)
                    {
                        case 0:
                            node.Text = make.Title;
                            db.RequireSave = true;
                            break;
                        case 1:
                            // A model node also refreshes its parent make's text, and a series
                            // node refreshes both ancestors below.
                            node.Parent.Text = make.Title;
                            if (model != null)
                            {
                                node.Text = model.Title;
                                db.RequireSave = true;
                            }
                            break;
                        case 2:
                            node.Parent.Parent.Text = make.Title;
                            if (model != null)
                            {
                                node.Parent.Text = model.Title;
                                db.RequireSave = true;
                            }
                            if (series != null)
                            {
                                node.Text = series.Title;
                                db.RequireSave = true;
                            }
                            break;
                    }
                }
            }
        }


        /// <summary>
        /// DefaultButton2 makes No the default button, so pressing Enter does not delete.
        /// </summary>
        private MsgBoxResult ShowDeletePrompt(String name)
        {
            return Misc.MsgBox("Are you sure you wish to delete \"" + name + "\"?",
                MsgBoxStyle.Question | MsgBoxStyle.YesNo | MsgBoxStyle.DefaultButton2);
        }

        /// <summary>
        /// Deletes the selected make, model or series from the database and from the tree after a
        /// Yes. Each level resolves its ancestors by node text first, and a failed lookup ends the
        /// method without a prompt.
        /// </summary>
        private void VehDelSelectedNode()
        {
            EmissionsDatabase db;
            VehicleMake make = null;
            VehicleModel model = null;
            VehicleSeries series = null;
            MsgBoxResult result;
            TreeNode node = VehGetSelectedNode();

            if (node == null)
                return;
            db = mainForm.getEmissionDb();
            if (node.ImageIndex == 0)
            {
                make = db.findMake(node.Text);
                if (make != null)
                {
                    result = ShowDeletePrompt(make.Title);
                    if (result == MsgBoxResult.Yes)
                    {
                        // Database first, then the tree node. Removing a make node also takes its
                        // model and series nodes out of the tree, since they are its children.
                        db.Remove(make);
                        mainForm.tvOptVehicles.Nodes.Remove(node);
                        mainForm.tvOptVehicles.Refresh();
                        db.RequireSave = true;
                    }
                }
            }
            else if (node.ImageIndex == 1)
            {
                String mk = node.Parent.Text;
                String md = node.Text;
                make = db.findMake(mk);
                if (make != null)
                {
                    model = db.findModel(make, md);
                    if (model != null)
                    {
                        result = ShowDeletePrompt(model.Title);
                        if (result == MsgBoxResult.Yes)
                        {
                            // Model removal is given the make and the model.
                            db.Remove(make, model);
                            mainForm.tvOptVehicles.Nodes.Remove(node);
                            mainForm.tvOptVehicles.Refresh();
                            db.RequireSave = true;
                        }
                    }
                }
            }
            else if (node.ImageIndex == 2)
            {
                String mk = node.Parent.Parent.Text;
                String md = node.Parent.Text;
                String se = node.Text;
                make = db.findMake(mk);
                if (make != null)
                {
                    model = db.findModel(make, md);
                    if (model != null)
                    {
                        series = db.findSeries(model, se);
                        if (series != null)
                        {
                            result = ShowDeletePrompt(series.Title);
                            if (result == MsgBoxResult.Yes)
                            {
                                // Series removal is given the model and the series; the make only
                                // serves to find the model.
                                db.Remove(model, series);
                                mainForm.tvOptVehicles.Nodes.Remove(node);
                                mainForm.tvOptVehicles.Refresh();
                                db.RequireSave = true;
                            }
                        }
                    }
                }
            }
        }

        private void mnuVehiclesProperties_Click(object sender, EventArgs e)
        {
            VehEditSelectedNode();
        }

        private void tvOptVehicles_NodeMouseClick(object sender, TreeNodeMouseClickEventArgs e)
        {

        }

        /// <summary>
        /// Double-clicking an examiner acts like the Edit button.
        /// </summary>
        private void lvOptExaminers_DoubleClick(object sender, EventArgs e)
        {
            btnOptExaminerEdit_Click(null, EventArgs.Empty);
        }

        private void lvOptExaminers_SelectedIndexChanged(object sender, EventArgs e)
        {
            UpdateExaminerPage();
        }

        /// <summary>
        /// Enables Edit and Delete only while at least one examiner row is selected.
        /// </summary>
        private void UpdateExaminerPage()
        {
            if (mainForm == null)
                return;
            ListView view;
            bool selected = false;

            view = mainForm.lvOptExaminers;
            selected = false;
            if (view.SelectedIndices != null)
            {
                if (view.SelectedIndices.Count != 0)
                    selected = true;
            }

            if (selected)
            {
                mainForm.btnOptExaminerDel.Enabled = true;
                mainForm.btnOptExaminerEdit.Enabled = true;
            }
            else
            {
                mainForm.btnOptExaminerDel.Enabled = false;
                mainForm.btnOptExaminerEdit.Enabled = false;
            }
        }

        /// <summary>
        /// Deletes the examiner at the first selected row and saves the list. The row index is used
        /// as the ExaminerDb index, which holds because displayExaminers adds one row per item in
        /// list order.
        /// </summary>
        private void btnOptExaminerDel_Click(object sender, EventArgs e)
        {
            if (mainForm == null)
                return;
            ListView view = mainForm.lvOptExaminers;
            ExaminerDb examiners = mainForm.getExaminers();
            ListView.SelectedIndexCollection indices;
            int index;
            Examiner examiner;

            if (examiners == null)
                return;
            indices = view.SelectedIndices;
            if (indices == null)
                return;
            if (indices.Count == 0)
                return;
            index = indices[0];
            // Guards against a list that has more rows than the database has items.
            if (index >= examiners.Count)
                return;

            examiner = examiners.Items[index];
            if (Misc.MsgBox("Are you sure you want delete \"" + examiner.getFullName() + "\"?", MsgBoxStyle.Question | MsgBoxStyle.YesNo | MsgBoxStyle.DefaultButton2) == MsgBoxResult.Yes)
            {
                // Saved immediately, then the list is rebuilt so the row numbers close up.
                examiners.RemoveAt(index);
                examiners.Save();
                displayExaminers();
            }
        }

        /// <summary>
        /// Edits the examiner at the first selected row in frmNewExaminer. On OK the result
        /// replaces the entry at that index, and the list is saved and redisplayed.
        /// </summary>
        private void btnOptExaminerEdit_Click(object sender, EventArgs e)
        {
            if (mainForm == null)
                return;
            ListView view = mainForm.lvOptExaminers;
            ExaminerDb examiners = mainForm.getExaminers();
            ListView.SelectedIndexCollection indices;
            int index;
            frmNewExaminer editor;

            indices = view.SelectedIndices;
            if (indices == null)
                return;
            if (indices.Count == 0)
                return;
            index = indices[0];
            if (index >= examiners.Count)
                return;

            editor = new frmNewExaminer(examiners.Items[index]);
            editor.ShowDialog();
            if (editor.GetResult() == DialogResult.OK)
            {
                examiners.Edit(index, editor.GetExaminer());
                mainForm.getExaminers().Save();
                displayExaminers();
            }
        }

        /// <summary>
        /// Opens an empty examiner editor and appends the result on OK, then redisplays the list.
        /// </summary>
        private void btnOptExaminerAdd_Click(object sender, EventArgs e)
        {
            frmNewExaminer editor = new frmNewExaminer(null);
            editor.ShowDialog();
            if (editor.GetResult() == DialogResult.OK)
            {
                mainForm.getExaminers().Add(editor.GetExaminer());
                displayExaminers();
            }
        }

        /// <summary>
        /// Sorts the database alphabetically and lets it rebuild the tree; does nothing without a
        /// form or database.
        /// </summary>
        private void displayVehicles()
        {
            if (mainForm == null)
                return;

            EmissionsDatabase db = mainForm.getEmissionDb();
            if (db == null)
                return;

            TreeView view = mainForm.tvOptVehicles;

            db.SortAphabetical();
            db.PopulateTreeView(view);
        }

        /// <summary>
        /// Rebuilds the examiner list. Column 0 is a 1-based row number, followed by id, first
        /// name, last name and the short form of the most recent test date. Row i shows Items[i],
        /// the order Edit and Delete rely on.
        /// </summary>
        private void displayExaminers()
        {
            if (mainForm == null)
                return;

            ListView view = mainForm.lvOptExaminers;
            ListViewItem item;
            ExaminerDb examiners = mainForm.getExaminers();
            if (examiners == null)
                return;
            view.Items.Clear();
            for (int i = 0; i < examiners.Count; i++)
            {
                Examiner examiner = examiners.Items[i];

                item = new ListViewItem();
                item.Text = Convert.ToString(i + 1);
                item.SubItems.Add(examiner.id);
                item.SubItems.Add(examiner.firstName);
                item.SubItems.Add(examiner.lastName);
                item.SubItems.Add(examiner.recentTestDate.ToShortDateString());
                view.Items.Add(item);
            }

            // Refreshes the Edit and Delete buttons, since Items.Clear also clears the selection.
            UpdateExaminerPage();
        }
        
        /// <summary>
        /// Copies the general, test-parameter, webcam and interface-port controls into the settings
        /// and saves them. When a gas or combo meter is connected it then sends the test-station
        /// details, and finally it calls UpdateMotServer on the form.
        /// </summary>
        private void SaveSettings()
        {
            // Uses a local fetched from the form rather than the settings field, so it works even
            // before onPageInit has run.
            GasSettings settings = mainForm.getSettings();
            globalMod = mainForm.getGlobalModule();

            // Indices are cast straight to the enums, so list positions must match the enum
            // values: Celsius then Fahrenheit for units, and Kilometer, Mile, Hour for the
            // odometer, the orders in which onPageInit adds them.
            settings.units = (UnitType)(byte)mainForm.cbOptGenUnits.SelectedIndex;
            settings.unitOdometer = (OdometerUnit)(byte)mainForm.cbOptGenUnitOdometer.SelectedIndex;
            settings.coAsPpm = mainForm.chkOptGenCoAsPPM.Checked;
            settings.templateFile_Test = mainForm.txtOptGenTemplateFileTest.Text;
            mainForm.ckOptReportVIN.Checked = true;
            settings.testParamSkipFirstIdleTest = mainForm.chkOptTestSkipInitIdle.Checked;
            settings.testParamPerform2ndFastIdle = mainForm.chkOptTestPerform2ndFastIdle.Checked;
            settings.testParamSkipOilTempCheck = mainForm.chkOptTestSkipOilTemp.Checked;
            // SelectedItem is null when no camera is selected, and that null becomes the stored
            // name.
            settings.webcamName = (string)mainForm.cbOptWebCam.SelectedItem;

            settings.VosaGasEnabled = mainForm.chkOptVosaGasEnable.Checked;
            settings.VosaGasPort = (String)mainForm.cbOptVosaGasPort.SelectedItem;
            // An unselected port is stored as an empty string rather than null; the smoke port
            // below follows the same rule.
            if (settings.VosaGasPort == null)
                settings.VosaGasPort = "";
            settings.VosaSmokeEnabled = mainForm.chkOptVosaSmokeEnable.Checked;
            settings.VosaSmokePort = (String)mainForm.cbOptVosaSmokePort.SelectedItem;
            if (settings.VosaSmokePort == null)
                settings.VosaSmokePort = "";

            // Marks the object changed before saving, as every other writer on this page does.
            settings.isChanged = true;
            settings.SaveSettings();

            if (globalMod != null)
            {
                if (globalMod.IsDeviceConnected())
                {
                    if (settings.isGasAnalyser || settings.isCombo)
                    {
                        // Only gas or combo units receive the station details, and only while a
                        // device is connected.
                        globalMod.gGasMeter.SetInfoVehicleTestStation(settings.testStation);
                    }
                }
            }
            mainForm.UpdateMotServer();

        }

        /// <summary>
        /// Stores the webcam flag. onPageInit assigns Checked without setting Tag, so loading the
        /// webcam sub-tab stores the current value back and sets isChanged.
        /// </summary>
        private void ckOptWebCam_CheckedChanged(object sender, EventArgs e)
        {
            if (ckOptWebCam.Tag != null)
                return;
            if (settings != null)
            {
                settings.webcamEnabled = ckOptWebCam.Checked;
                settings.isChanged = true;
            }
        }

        /// <summary>
        /// Writes only while the box has focus, so the text that onPageInit fills in from
        /// testStation does not echo back into settings.
        /// </summary>
        private void txtOptVTSName_TextChanged(object sender, EventArgs e)
        {
            if (txtOptVTSName.Focused)
            {
                settings.testStation.Name = txtOptVTSName.Text;
                settings.isChanged = true;
            }
        }

        /// <summary>
        /// Same focus rule for the station number.
        /// </summary>
        private void txtOptVTSNumber_TextChanged(object sender, EventArgs e)
        {
            if (txtOptVTSNumber.Focused)
            {
                settings.testStation.Number = txtOptVTSNumber.Text;
                settings.isChanged = true;
            }
        }

        /// <summary>
        /// Same focus rule for the station address.
        /// </summary>
        private void txtOptVTSAddr_TextChanged(object sender, EventArgs e)
        {
            if (txtOptVTSAddr.Focused)
            {
                settings.testStation.Address = txtOptVTSAddr.Text;
                settings.isChanged = true;
            }
        }

        /// <summary>
        /// The report check-box handlers share one pattern: the Tag guard, a null check, and one
        /// flag in settings. onPageInit assigns Checked without setting Tag, so loading the Report
        /// sub-tab runs them and sets isChanged.
        /// </summary>
        private void ckOptReportYoM_CheckedChanged(object sender, EventArgs e)
        {
            if (ckOptReportYoM.Tag != null)
                return;
            if (settings != null)
            {
                settings.reportShowYearOfManufacture = ckOptReportYoM.Checked;
                settings.isChanged = true;
            }
        }

        private void ckOptReportBody_CheckedChanged(object sender, EventArgs e)
        {
            if (ckOptReportBody.Tag != null)
                return;
            if (settings != null)
            {
                settings.reportShowBody = ckOptReportBody.Checked;
                settings.isChanged = true;
            }
        }

        private void ckOptReportEngineCC_CheckedChanged(object sender, EventArgs e)
        {
            if (ckOptReportEngineCC.Tag != null)
                return;
            if (settings != null)
            {
                settings.reportShowEngineCc = ckOptReportEngineCC.Checked;
                settings.isChanged = true;
            }
        }

        private void ckOptReportAfr_CheckedChanged(object sender, EventArgs e)
        {
            if (ckOptReportAfr.Tag != null)
                return;
            if (settings != null)
            {
                settings.reportShowAfr = ckOptReportAfr.Checked;
                settings.isChanged = true;
            }
        }

        private void ckOptReportShowCylinders_CheckedChanged(object sender, EventArgs e)
        {
            if (ckOptReportShowCylinders.Tag != null)
                return;
            if (settings != null)
            {
                settings.reportShowCylinders = ckOptReportShowCylinders.Checked;
                settings.isChanged = true;
            }
        }

        public string Title
        {
            get { return title; }
            set { title = value; }
        }

        public System.Windows.Forms.TabPage Page
        {
            get { return tabPage; }
            set { tabPage = value; }
        }

        /// <summary>
        /// getTitle and getTabPage return the same fields as the Title and Page properties.
        /// </summary>
        public virtual string getTitle()
        {
            return title;
        }

        public virtual System.Windows.Forms.TabPage getTabPage()
        {
            return tabPage;
        }

        /// <summary>
        /// Fills only the currently selected sub-tab from settings; the others are filled when a
        /// sub-tab switch selects them. Its branches match tabsOption_SelectedIndexChanged except
        /// in the places noted below, and unlike that handler it does not call SaveSettings.
        /// </summary>
        public virtual void onPageInit()
        {
            int[] tBaudrate = new int[] { 1200, 2400, 4800, 9600, 14400, 28800, 36000, 115000 };
            CGlobal globalMod;
            CGasMeter meter;
            // The config objects start fresh on each call. In the WiFi branch they are read from
            // the meters only when a device is connected; otherwise the fields are filled from
            // their initial values.
            WiFiConfig cfgWF1 = new WiFiConfig();
            WiFiConfig cfgWF2 = new WiFiConfig();
            TCPIPConfig cfgIP1 = new TCPIPConfig();
            TCPIPConfig cfgIP2 = new TCPIPConfig();

            globalMod = mainForm.getGlobalModule();
            // Refreshes the cached settings field that the change handlers use.
            settings = mainForm.getSettings();

            // Shown only while WiFi settings are read from a connected device.
            LoadingWindow waitingWindow = new LoadingWindow();

            if (mainForm.tabsOption.SelectedTab == mainForm.tabOptGeneral)
            {
                mainForm.cbOptGenUnits.Items.Clear();
                mainForm.cbOptGenUnits.Items.Add("Celsius");
                mainForm.cbOptGenUnits.Items.Add("Fahrenheit");
                // Any unit other than Celsius selects Fahrenheit.
                if (settings.units == UnitType.Celsius)
                    mainForm.cbOptGenUnits.SelectedIndex = 0;
                else
                    mainForm.cbOptGenUnits.SelectedIndex = 1;

                mainForm.cbOptGenUnitOdometer.Items.Clear();
                mainForm.cbOptGenUnitOdometer.Items.Add("Kilometer");
                mainForm.cbOptGenUnitOdometer.Items.Add("Mile");
                mainForm.cbOptGenUnitOdometer.Items.Add("Hour");
                // Miles selects 1 and engine hours 2; any other unit shows Kilometer.
                switch (settings.unitOdometer)
                {
                    case OdometerUnit.OdometerUnit_Miles:
                        mainForm.cbOptGenUnitOdometer.SelectedIndex = 1;
                        break;
                    case OdometerUnit.OdometerUnit_EngineHours:
                        mainForm.cbOptGenUnitOdometer.SelectedIndex = 2;
                        break;
                    default:
                        mainForm.cbOptGenUnitOdometer.SelectedIndex = 0;
                        break;
                }

                mainForm.chkOptGenCoAsPPM.Checked = settings.coAsPpm;
                mainForm.txtOptGenTemplateFileTest.Text = settings.templateFile_Test;
                // The leak-test and O2 buttons are enabled only for gas-measuring units. This is
                // done here and not on a sub-tab switch.
                if (settings.isGasAnalyser || settings.isCombo)
                {
                    mainForm.cbOptGenLeakTest.Enabled = true;
                    mainForm.btnCalibInstallO2.Enabled = true;
                }
                else
                {
                    mainForm.cbOptGenLeakTest.Enabled = false;
                    mainForm.btnCalibInstallO2.Enabled = false;
                }
            }
            else if (mainForm.tabsOption.SelectedTab == mainForm.tabOptWebCam)
            {
                // Assigned without Tag, so ckOptWebCam_CheckedChanged runs and stores the same
                // value.
                mainForm.ckOptWebCam.Checked = settings.webcamEnabled;
                LoadWebcams(mainForm.cbOptWebCam, settings.webcamName);
            }
            else if (mainForm.tabsOption.SelectedTab == mainForm.tabOptVTS)
            {
                // With a connected gas or combo meter the sub-tab is hidden while the station
                // details are requested; the boxes are then filled from settings.testStation and
                // the sub-tab is shown again.
                if (globalMod != null)
                {
                    if (globalMod.IsDeviceConnected())
                    {
                        mainForm.tabOptVTS.Hide();
                        if (settings.isGasAnalyser || settings.isCombo)
                        {
                            if (globalMod.gGasMeter.ReqInfoVehicleTestStation() == GasCode.Accepted)
                            {
                            }
                        }
                    }
                }
                // These assignments happen while the boxes are unfocused, so the VTS TextChanged
                // handlers do not write them back.
                mainForm.txtOptVTSName.Text = settings.testStation.Name;
                mainForm.txtOptVTSAddr.Text = settings.testStation.Address;
                mainForm.txtOptVTSNumber.Text = settings.testStation.Number;
                mainForm.tabOptVTS.Show();
            }
            else if (mainForm.tabsOption.SelectedTab == mainForm.tabOptSmokeMeter)
            {
                if (cbOptSmokUnit != null)
                {
                    // Tag "HALT" spans Items.Clear and the index assignment, both of which can
                    // raise SelectedIndexChanged, so the stored unit is not rewritten.
                    cbOptSmokUnit.Tag = "HALT";
                    cbOptSmokUnit.Items.Clear();
                    cbOptSmokUnit.Items.Add("Opacity (%)");
                    cbOptSmokUnit.Items.Add("Absorption (m⁻¹)");
                    // The UK build fixes the smoke unit; the list still shows the stored choice.
                    if (Config.IsBuildUK())
                        cbOptSmokUnit.Enabled = false;
                    else
                        cbOptSmokUnit.Enabled = true;
                    if (settings.unitSmoke == SmokeUnit.SmokeUnitOpacity)
                        cbOptSmokUnit.SelectedIndex = 0;
                    else
                        cbOptSmokUnit.SelectedIndex = 1;
                    cbOptSmokUnit.Tag = null;
                }

                if (ckOptSmokWeeklyCheck != null)
                {
                    ckOptSmokWeeklyCheck.Tag = "HALT";
                    ckOptSmokWeeklyCheck.Checked = settings.weeklyCheck;
                    ckOptSmokWeeklyCheck.Tag = null;
                }
                if (txtWCFilterOpacity != null)
                {
                    txtWCFilterOpacity.Text = settings.smokeRefFilter.ToString();
                    // Reads ckOptSmokWeeklyCheck, so the weekly-check box must already hold the
                    // stored flag, as it does from just above.
                    txtWCFilterOpacity.Enabled = ckOptSmokWeeklyCheck.Checked;
                }
                if (txtWCFilterAbsorption != null)
                {
                    txtWCFilterAbsorption.Text = new Opacity(settings.smokeRefFilter).ToAbsorption(Units.EOPL_215_UNFILTERED).ToString();
                }
            }
            else if (mainForm.tabsOption.SelectedTab == mainForm.tabOptTestParam)
            {
                // Assigned without Tag, so chkOptTestLimitForce_CheckedChanged runs and writes the
                // same value back.
                chkOptTestLimitForce.Checked = settings.forceDefaultLimits;
                chkOptTestEnableDieselGasTest.Checked = settings.enableGasTestForDiesel;
                ShowConditions(settings.testConditions);

                if (cbOptTestRespTimeInitIdle != null)
                {
                    cbOptTestRespTimeInitIdle.Tag = "HALT";
                    cbOptTestRespTimeInitIdle.Items.Clear();
                    cbOptTestRespTimeInitIdle.Items.Add("15 sec");
                    cbOptTestRespTimeInitIdle.Items.Add("20 sec");
                    cbOptTestRespTimeInitIdle.Items.Add("25 sec");
                    cbOptTestRespTimeInitIdle.Items.Add("30 sec");
                    cbOptTestRespTimeInitIdle.Items.Add("45 sec");
                    cbOptTestRespTimeInitIdle.Items.Add("60 sec");
                    cbOptTestRespTimeInitIdle.Items.Add("90 sec");
                    cbOptTestRespTimeInitIdle.Items.Add("120 sec");
                    // Value-to-index table, the reverse of the handler's: 60 selects index 5. An
                    // unlisted value such as 35 shows "15 sec", but the stored value is untouched
                    // because Tag blocks the handler; it changes only when the user picks an
                    // entry.
                    switch (settings.testResponseTimeInitIdle)
                    {
                        case 15: cbOptTestRespTimeInitIdle.SelectedIndex = 0; break;
                        case 20: cbOptTestRespTimeInitIdle.SelectedIndex = 1; break;
                        case 25: cbOptTestRespTimeInitIdle.SelectedIndex = 2; break;
                        case 30: cbOptTestRespTimeInitIdle.SelectedIndex = 3; break;
                        case 45: cbOptTestRespTimeInitIdle.SelectedIndex = 4; break;
                        case 60: cbOptTestRespTimeInitIdle.SelectedIndex = 5; break;
                        case 90: cbOptTestRespTimeInitIdle.SelectedIndex = 6; break;
                        case 120: cbOptTestRespTimeInitIdle.SelectedIndex = 7; break;
                        default: cbOptTestRespTimeInitIdle.SelectedIndex = 0; break;
                    }
                    cbOptTestRespTimeInitIdle.Tag = null;
                }
                if (cbOptTestRespTimeFastIdle != null)
                {
                    cbOptTestRespTimeFastIdle.Tag = "HALT";
                    cbOptTestRespTimeFastIdle.Items.Clear();
                    cbOptTestRespTimeFastIdle.Items.Add("15 sec");
                    cbOptTestRespTimeFastIdle.Items.Add("20 sec");
                    cbOptTestRespTimeFastIdle.Items.Add("25 sec");
                    cbOptTestRespTimeFastIdle.Items.Add("30 sec");
                    cbOptTestRespTimeFastIdle.Items.Add("45 sec");
                    cbOptTestRespTimeFastIdle.Items.Add("60 sec");
                    cbOptTestRespTimeFastIdle.Items.Add("90 sec");
                    cbOptTestRespTimeFastIdle.Items.Add("120 sec");
                    // Same reverse table for the fast idle time: 90 selects index 6.
                    switch (settings.testResponseTimeFastIdle)
                    {
                        case 15: cbOptTestRespTimeFastIdle.SelectedIndex = 0; break;
                        case 20: cbOptTestRespTimeFastIdle.SelectedIndex = 1; break;
                        case 25: cbOptTestRespTimeFastIdle.SelectedIndex = 2; break;
                        case 30: cbOptTestRespTimeFastIdle.SelectedIndex = 3; break;
                        case 45: cbOptTestRespTimeFastIdle.SelectedIndex = 4; break;
                        case 60: cbOptTestRespTimeFastIdle.SelectedIndex = 5; break;
                        case 90: cbOptTestRespTimeFastIdle.SelectedIndex = 6; break;
                        case 120: cbOptTestRespTimeFastIdle.SelectedIndex = 7; break;
                        default: cbOptTestRespTimeFastIdle.SelectedIndex = 0; break;
                    }
                    cbOptTestRespTimeFastIdle.Tag = null;
                }
                if (cbOptTestRespTimeIdle != null)
                {
                    cbOptTestRespTimeIdle.Tag = "HALT";
                    cbOptTestRespTimeIdle.Items.Clear();
                    cbOptTestRespTimeIdle.Items.Add("15 sec");
                    cbOptTestRespTimeIdle.Items.Add("20 sec");
                    cbOptTestRespTimeIdle.Items.Add("25 sec");
                    cbOptTestRespTimeIdle.Items.Add("30 sec");
                    cbOptTestRespTimeIdle.Items.Add("45 sec");
                    cbOptTestRespTimeIdle.Items.Add("60 sec");
                    cbOptTestRespTimeIdle.Items.Add("90 sec");
                    cbOptTestRespTimeIdle.Items.Add("120 sec");
                    // Same reverse table for the idle time: 20 selects index 1.
                    switch (settings.testResponseTimeIdle)
                    {
                        case 15: cbOptTestRespTimeIdle.SelectedIndex = 0; break;
                        case 20: cbOptTestRespTimeIdle.SelectedIndex = 1; break;
                        case 25: cbOptTestRespTimeIdle.SelectedIndex = 2; break;
                        case 30: cbOptTestRespTimeIdle.SelectedIndex = 3; break;
                        case 45: cbOptTestRespTimeIdle.SelectedIndex = 4; break;
                        case 60: cbOptTestRespTimeIdle.SelectedIndex = 5; break;
                        case 90: cbOptTestRespTimeIdle.SelectedIndex = 6; break;
                        case 120: cbOptTestRespTimeIdle.SelectedIndex = 7; break;
                        default: cbOptTestRespTimeIdle.SelectedIndex = 0; break;
                    }
                    cbOptTestRespTimeIdle.Tag = null;
                }
                if (cbOptTestPreludeTime != null)
                {
                    cbOptTestPreludeTime.Tag = "HALT";
                    cbOptTestPreludeTime.Items.Clear();
                    cbOptTestPreludeTime.Items.Add("15 sec");
                    cbOptTestPreludeTime.Items.Add("20 sec");
                    cbOptTestPreludeTime.Items.Add("25 sec");
                    cbOptTestPreludeTime.Items.Add("30 sec");
                    cbOptTestPreludeTime.Items.Add("35 sec");
                    cbOptTestPreludeTime.Items.Add("40 sec");
                    cbOptTestPreludeTime.Items.Add("45 sec");
                    cbOptTestPreludeTime.Items.Add("50 sec");
                    // Prelude reverse table: the values 15 to 50 map to index (value − 15) / 5, so
                    // 40 selects 5; anything else shows index 0 without changing the stored value.
                    switch (settings.testParamPreludeTime)
                    {
                        case 15: cbOptTestPreludeTime.SelectedIndex = 0; break;
                        case 20: cbOptTestPreludeTime.SelectedIndex = 1; break;
                        case 25: cbOptTestPreludeTime.SelectedIndex = 2; break;
                        case 30: cbOptTestPreludeTime.SelectedIndex = 3; break;
                        case 35: cbOptTestPreludeTime.SelectedIndex = 4; break;
                        case 40: cbOptTestPreludeTime.SelectedIndex = 5; break;
                        case 45: cbOptTestPreludeTime.SelectedIndex = 6; break;
                        case 50: cbOptTestPreludeTime.SelectedIndex = 7; break;
                        default: cbOptTestPreludeTime.SelectedIndex = 0; break;
                    }
                    cbOptTestPreludeTime.Tag = null;
                }
                mainForm.chkOptTestSkipInitIdle.Checked = settings.testParamSkipFirstIdleTest;
                mainForm.chkOptTestPerform2ndFastIdle.Checked = settings.testParamPerform2ndFastIdle;
                mainForm.chkOptTestSkipOilTemp.Checked = settings.testParamSkipOilTempCheck;
            }
            else if (mainForm.tabsOption.SelectedTab == mainForm.tabOptVehTypes)
            {
                // The vehicle and examiner sub-tabs rebuild their views from the databases.
                displayVehicles();
            }
            else if (mainForm.tabsOption.SelectedTab == mainForm.tabOptExaminers)
            {
                displayExaminers();
            }
            else if (mainForm.tabsOption.SelectedTab == mainForm.tabOptReport)
            {
                mainForm.ckOptReportVIN.Checked = settings.reportShowVin;
                mainForm.ckOptReportBody.Checked = settings.reportShowBody;
                mainForm.ckOptReportYoM.Checked = settings.reportShowYearOfManufacture;
                mainForm.ckOptReportEngineCC.Checked = settings.reportShowEngineCc;
                mainForm.ckOptReportLambda.Checked = settings.reportShowLambda;
                mainForm.ckOptReportAfr.Checked = settings.reportShowAfr;
                mainForm.ckOptReportOilTemp.Checked = settings.reportShowOilTemp;

                mainForm.ckOptReportShowGraphs.Checked = settings.reportShowGraphs;
                mainForm.ckOptReportShowGraphLimit.Checked = settings.reportShowLimitOnGraph;
                mainForm.ckOptReportShowVts.Checked = settings.reportShowVts;
                mainForm.ckOptReportShowCylinders.Checked = settings.reportShowCylinders;
            }
            else if (mainForm.tabsOption.SelectedTab == mainForm.tabOptVosaInterface)
            {
                // Interface sub-tab: two enable boxes and two port lists, the lists built by
                // PopulateComPort with the stored port preselected.
                if (chkOptVosaGasEnable != null)
                    chkOptVosaGasEnable.Checked = settings.VosaGasEnabled;
                if (chkOptVosaSmokeEnable != null)
                    chkOptVosaSmokeEnable.Checked = settings.VosaSmokeEnabled;
                if (cbOptVosaGasPort != null)
                    PopulateComPort(cbOptVosaGasPort, settings.VosaGasPort);
                if (cbOptVosaSmokePort != null)
                    PopulateComPort(cbOptVosaSmokePort, settings.VosaSmokePort);
            }
            else if (mainForm.tabsOption.SelectedTab == mainForm.tabOptMTSKeys)
            {
                
            }
            else if (mainForm.tabsOption.SelectedTab == mainForm.tabOptWiFiSettings)
            {
                // With a device connected, the sub-tab is hidden behind a loading window while the
                // first meter's WiFi and TCP/IP settings are read into cfgWF1 and cfgIP1, and on
                // combo units the second meter's into cfgWF2 and cfgIP2.
                if (globalMod != null)
                {
                    if (globalMod.IsDeviceConnected())
                    {
                        mainForm.tabOptWiFiSettings.Hide();
                        waitingWindow.Show();
                        meter = globalMod.gGasMeter;
                        // The first meter gets isGasAnalyser as it is; the second meter, below,
                        // gets it inverted.
                        meter.ReqGAWiFiSettings(cfgWF1, settings.isGasAnalyser);
                        meter.ReqGATCPIPSettings(cfgIP1, settings.isGasAnalyser);                       

                        mainForm.chkWCAdvancedS.Enabled = true;

                        // When the PC is linked to the device over WiFi, the editing buttons are
                        // disabled and lblstaticMsg is shown; the reset and save handlers likewise
                        // require a COM link.
                        if (settings.connectionType == Channels.WIFI)
                        {
                            mainForm.cbWCWiFiMode.Enabled = false;
                            mainForm.btnWCResetDefault.Enabled = false;
                            mainForm.btnWCSave.Enabled = false;
                            mainForm.btnWCRestart.Enabled = false;
                            mainForm.chkWCMACAddr.Enabled = false;
                            mainForm.lblstaticMsg.Visible = true;
                        }
                        else
                        {
                            mainForm.cbWCWiFiMode.Enabled = true;
                            mainForm.btnWCResetDefault.Enabled = true;
                            mainForm.btnWCSave.Enabled = true;
                            mainForm.btnWCRestart.Enabled = true;
                            // The MAC option is offered only in direct mode, index 1.
                            if (mainForm.cbWCWiFiMode.SelectedIndex == 1)
                                mainForm.chkWCMACAddr.Enabled = true;
                            else
                                mainForm.chkWCMACAddr.Enabled = false;
                            mainForm.lblstaticMsg.Visible = false;
                        }
                        mainForm.btnWCCancel.Enabled = true;

                        // Shows the meter's current AssignNewMAC flag, which btnWCSave_Click sets
                        // before it sends settings.
                        mainForm.chkWCMACAddr.Checked = meter.AssignNewMAC;

                        // Combo units show and arrange the second meter's form; other units hide
                        // it in the else branch.
                        if (settings.isCombo)
                        {
                            CGasMeter meter2 = globalMod.gGasMeter2;
                            meter2.ReqGAWiFiSettings(cfgWF2, !settings.isGasAnalyser);
                            meter2.ReqGATCPIPSettings(cfgIP2, !settings.isGasAnalyser);
                            
                            mainForm.chkSmokeAdvancedS.Enabled = true;

                            if (settings.connectionType == Channels.WIFI)
                            {
                                mainForm.cbSmokeWiFiMode.Enabled = false;
                                mainForm.btnSmokeWiFiDefault.Enabled = false;
                                mainForm.btnSmokeWiFiSave.Enabled = false;
                                mainForm.btnSmokeWiFiRestart.Enabled = false;
                                mainForm.chkSmokeMACAddr.Enabled = false;
                                mainForm.lblstaticMsg.Visible = true;
                            }
                            else
                            {
                                mainForm.cbSmokeWiFiMode.Enabled = true;
                                mainForm.btnSmokeWiFiDefault.Enabled = true;
                                mainForm.btnSmokeWiFiSave.Enabled = true;
                                mainForm.btnSmokeWiFiRestart.Enabled = true;
                                if (mainForm.cbSmokeWiFiMode.SelectedIndex == 1)
                                    mainForm.chkSmokeMACAddr.Enabled = true;
                                else
                                    mainForm.chkWCMACAddr.Enabled = false;
                                mainForm.lblstaticMsg.Visible = false;
                            }
                            mainForm.btnSmokeWiFiReload.Enabled = true;
                            mainForm.chkSmokeMACAddr.Checked = meter2.AssignNewMAC;

                            mainForm.btnSmokeWiFiSave.Visible = true;
                            mainForm.btnSmokeWiFiReload.Visible = true;
                            mainForm.btnSmokeWiFiDefault.Visible = true;
                            mainForm.btnSmokeWiFiRestart.Visible = true;
                            mainForm.gbSmokeWiFi.Visible = true;
                            mainForm.gbSmokeTCP.Visible = true;
                            mainForm.gbSmokeIP.Visible = true;
                            mainForm.gbSmokeMask.Visible = true;
                            mainForm.gbSmokeGateway.Visible = true;
                            if (mainForm.cbSmokeWiFiMode.SelectedIndex == 1)
                            {
                                mainForm.cbSmokeSSID.Enabled = false;
                                mainForm.chkSmokeMACAddr.Enabled = true;
                                mainForm.cbSmokeSSID.Items.Clear();
                                if (globalMod != null && globalMod.IsDeviceConnected())
                                {
                                    mainForm.cbSmokeSSID.Text = "AUTOSMOKE" + globalMod.gGasMeter2.DeviceSerialNo;
                                }
                                mainForm.gbSmokeTCP.Visible = false;
                                mainForm.label170.Visible = false;
                                mainForm.cbSmokeSecureType.Visible = false;
                                mainForm.label169.Visible = false;
                                mainForm.txtSmokePassword.Visible = false;

                                mainForm.cbSmokeSecureType.Enabled = false;
                                mainForm.txtSmokePassword.Enabled = false;
                                mainForm.gbSmokeIP.Enabled = false;
                                mainForm.gbSmokeMask.Enabled = false;
                                mainForm.gbSmokeGateway.Enabled = false;
                                mainForm.txtSmokeTCPIPPort.Enabled = false;
                                mainForm.txtSmokeWiFiCh.Enabled = false;

                                mainForm.txtSmokePassword.Text = "<SMOKE_WIFI_PASSWORD>";
                                mainForm.cbSmokeSecureType.SelectedIndex = 2;
                                mainForm.SmokeIP1.Text = "10";
                                mainForm.SmokeIP2.Text = "10";
                                mainForm.SmokeIP3.Text = "10";
                                mainForm.SmokeIP4.Text = "10";
                                mainForm.SmokeMask1.Text = "255";
                                mainForm.SmokeMask2.Text = "255";
                                mainForm.SmokeMask3.Text = "255";
                                mainForm.SmokeMask4.Text = "0";
                                mainForm.SmokeGW1.Text = "10";
                                mainForm.SmokeGW2.Text = "10";
                                mainForm.SmokeGW3.Text = "10";
                                mainForm.SmokeGW4.Text = "10";
                                mainForm.txtSmokeTCPIPPort.Text ="3016";
                            }
                            else
                            {
                                // Router mode: the fields are unlocked, the SSID comes from
                                // settings.ssidgas when the saved mode is via access point, and
                                // security is cleared to -1 so Save requires a choice.
                                mainForm.chkSmokeMACAddr.Enabled = false;
                                mainForm.gbSmokeTCP.Visible = true;
                                mainForm.label170.Visible = true;
                                mainForm.cbSmokeSecureType.Visible = true;
                                mainForm.label169.Visible = true;
                                mainForm.txtSmokePassword.Visible = true;

                                mainForm.cbSmokeSSID.Enabled = true;
                                if (settings.wifimode == WiFiModes.ViaAP)
                                    mainForm.cbSmokeSSID.Text = settings.ssidgas;
                                else
                                    mainForm.cbSmokeSSID.Text = "";
                                mainForm.cbSmokeSecureType.Enabled = true;
                                mainForm.cbSmokeSecureType.SelectedIndex = -1;
                                mainForm.txtSmokePassword.Enabled = true;
                                mainForm.txtSmokePassword.Text = "";
                                mainForm.gbSmokeIP.Enabled = true;
                                mainForm.gbSmokeMask.Enabled = true;
                                mainForm.gbSmokeGateway.Enabled = true;
                                mainForm.txtSmokeTCPIPPort.Enabled = true;
                                mainForm.txtSmokeWiFiCh.Enabled = true;
                            }
                        }
                        else
                        {
                            // Units without a second meter hide all of its buttons and groups.
                            mainForm.btnSmokeWiFiSave.Visible = false;
                            mainForm.btnSmokeWiFiReload.Visible = false;
                            mainForm.btnSmokeWiFiDefault.Visible = false;
                            mainForm.btnSmokeWiFiRestart.Visible = false;
                            mainForm.gbSmokeWiFi.Visible = false;
                            mainForm.gbSmokeTCP.Visible = false;
                            mainForm.gbSmokeIP.Visible = false;
                            mainForm.gbSmokeMask.Visible = false;
                            mainForm.gbSmokeGateway.Visible = false;
                        }
                        mainForm.tabOptWiFiSettings.Show();
                        waitingWindow.Close();
                    }
                    else
                    {
                        // Without a connected device the first meter's editing controls are
                        // disabled.
                        mainForm.chkWCAdvancedS.Enabled = false;
                        mainForm.cbWCWiFiMode.Enabled = false;
                        mainForm.btnWCResetDefault.Enabled = false;
                        mainForm.btnWCSave.Enabled = false;
                        mainForm.btnWCCancel.Enabled = false;
                        mainForm.btnWCRestart.Enabled = false;
                        mainForm.chkWCMACAddr.Enabled = false;
                        mainForm.lblstaticMsg.Visible = false;
                    }
                }
                // Runs whether or not a device is connected; without one the configs hold their
                // initial values.
                if (settings.isCombo)
                {
                    if (cfgWF2.mode == WiFiModes.ViaAP)
                    {
                        mainForm.cbSmokeWiFiMode.SelectedIndex = 0;
                        mainForm.cbSmokeSSID.Text = cfgWF2.ssid;
                    }
                    else
                    {
                        mainForm.cbSmokeWiFiMode.SelectedIndex = 1;
                        mainForm.cbSmokeSSID.Enabled = false;
                        if (globalMod != null && globalMod.IsDeviceConnected())
                        {
                            mainForm.cbSmokeSSID.Text = "AUTOSMOKE" + globalMod.gGasMeter2.DeviceSerialNo;
                        }
                    }
                }
                else
                {
                    mainForm.chkWCAdvancedS.Checked = false;
                    mainForm.cbWCWiFiMode.Items.Clear();
                    mainForm.cbWCWiFiMode.Items.Add("Connected via router");
                    mainForm.cbWCWiFiMode.Items.Add("Connected directly");
                    // Mode mapping: ViaAP selects index 0 ("Connected via router"), any other mode
                    // index 1 ("Connected directly"). btnWCSave_Click casts the index back to
                    // WiFiModes.
                    if (cfgWF1.mode == WiFiModes.ViaAP)
                    {
                        mainForm.cbWCWiFiMode.SelectedIndex = 0;
                        mainForm.cbWCSSID.Text = cfgWF1.ssid;
                    }
                    else
                    {
                        mainForm.cbWCWiFiMode.SelectedIndex = 1;
                        mainForm.cbWCSSID.Enabled = false;
                        if (globalMod != null && globalMod.IsDeviceConnected())
                        {
                            // In direct mode the SSID is a prefix plus the meter's serial number;
                            // the prefix depends on whether the unit is a gas analyser.
                            mainForm.cbWCSSID.Text = (settings.isGasAnalyser ? "AUTOGAS" : "AUTOSMOKE") + globalMod.gGasMeter.DeviceSerialNo;
                        }
                    }
                }
                mainForm.chkSmokeAdvancedS.Checked = false;
                mainForm.cbSmokeWiFiMode.Items.Clear();
                mainForm.cbSmokeWiFiMode.Items.Add("Connected via router");
                mainForm.cbSmokeWiFiMode.Items.Add("Connected directly");
                // Security mapping: WEP shared 1, WPA2-PSK 2, WPA2 mixed 3, anything else 0.
                // btnWCSave_Click casts the index back to AuthTypes, so these positions and the
                // enum values must agree.
                switch (cfgWF1.auth)
                {
                    case AuthTypes.AuthWEPSHARED:
                        mainForm.cbWCSecureType.SelectedIndex = 1;
                        break;
                    case AuthTypes.AuthWPA2PSK:
                        mainForm.cbWCSecureType.SelectedIndex = 2;
                        break;
                    case AuthTypes.AuthWPA2MIXED:
                        mainForm.cbWCSecureType.SelectedIndex = 3;
                        break;
                    default:
                        mainForm.cbWCSecureType.SelectedIndex = 0;
                        break;
                }

                mainForm.txtWCPassword.Text = cfgWF1.wifipassword;

                switch (cfgWF2.auth)
                {
                    case AuthTypes.AuthWEPSHARED:
                        mainForm.cbSmokeSecureType.SelectedIndex = 1;
                        break;
                    case AuthTypes.AuthWPA2PSK:
                        mainForm.cbSmokeSecureType.SelectedIndex = 2;
                        break;
                    case AuthTypes.AuthWPA2MIXED:
                        mainForm.cbSmokeSecureType.SelectedIndex = 3;
                        break;
                    default:
                        mainForm.cbSmokeSecureType.SelectedIndex = 0;
                        break;
                }
                mainForm.txtSmokePassword.Text = cfgWF2.wifipassword;

                if (cfgIP1.ip != "")
                {
                    mainForm.IP1.Text = (cfgIP1.ip.Split('.'))[0];
                    mainForm.IP2.Text = (cfgIP1.ip.Split('.'))[1];
                    mainForm.IP3.Text = (cfgIP1.ip.Split('.'))[2];
                    mainForm.IP4.Text = (cfgIP1.ip.Split('.'))[3];

                    mainForm.Mask1.Text = (cfgIP1.ipmask.Split('.'))[0];
                    mainForm.Mask2.Text = (cfgIP1.ipmask.Split('.'))[1];
                    mainForm.Mask3.Text = (cfgIP1.ipmask.Split('.'))[2];
                    mainForm.Mask4.Text = (cfgIP1.ipmask.Split('.'))[3];

                    mainForm.GW1.Text = (cfgIP1.gw.Split('.'))[0];
                    mainForm.GW2.Text = (cfgIP1.gw.Split('.'))[1];
                    mainForm.GW3.Text = (cfgIP1.gw.Split('.'))[2];
                    mainForm.GW4.Text = (cfgIP1.gw.Split('.'))[3];
                }

                // Same split for the second meter's address, mask and gateway.
                if (cfgIP2.ip != "")
                {
                    mainForm.SmokeIP1.Text = (cfgIP2.ip.Split('.'))[0];
                    mainForm.SmokeIP2.Text = (cfgIP2.ip.Split('.'))[1];
                    mainForm.SmokeIP3.Text = (cfgIP2.ip.Split('.'))[2];
                    mainForm.SmokeIP4.Text = (cfgIP2.ip.Split('.'))[3];

                    mainForm.SmokeMask1.Text = (cfgIP2.ipmask.Split('.'))[0];
                    mainForm.SmokeMask2.Text = (cfgIP2.ipmask.Split('.'))[1];
                    mainForm.SmokeMask3.Text = (cfgIP2.ipmask.Split('.'))[2];
                    mainForm.SmokeMask4.Text = (cfgIP2.ipmask.Split('.'))[3];

                    mainForm.SmokeGW1.Text = (cfgIP2.gw.Split('.'))[0];
                    mainForm.SmokeGW2.Text = (cfgIP2.gw.Split('.'))[1];
                    mainForm.SmokeGW3.Text = (cfgIP2.gw.Split('.'))[2];
                    mainForm.SmokeGW4.Text = (cfgIP2.gw.Split('.'))[3];
                }

                mainForm.txtWCTCPIPPort.Text = cfgIP1.port;
                // Only onPageInit copies the reported port into settings.tcpsocket; the sub-tab
                // switch version does not.
                settings.tcpsocket = cfgIP1.port;
                mainForm.txtWCWiFiCh.Text = Convert.ToString(cfgWF1.wifichannel);
                // Port and channel stay hidden until chkWCAdvancedS is checked.
                mainForm.txtWCTCPIPPort.Visible = false;
                mainForm.label139.Visible = false;
                mainForm.txtWCWiFiCh.Visible = false;
                mainForm.label145.Visible = false;
            }
        }

        /// <summary>
        /// Lists the system's serial ports, sorted and upper-cased, then COM1 to COM32 that are not
        /// already among them, and selects the entry equal to selectedPort. With COM3 and COM10
        /// present, the list gains COM10, COM3, then COM1, COM2, COM4 to COM9 and COM11 to COM32.
        /// </summary>
        private void PopulateComPort(ComboBox listbox, string selectedPort)
        {
            // Tag is set for the duration of the fill, as the other list fills on this page do.
            listbox.Tag = "HALT";
            string[] allPorts = SerialPort.GetPortNames();
            int i;
            int j = 0;
            string name;
            if (allPorts != null)
            {
                Array.Sort(allPorts);
                for (i = 0; i < allPorts.Length; i++)
                {
                    allPorts[i] = allPorts[i].ToUpper();
                    name = allPorts[i];
                    listbox.Items.Add(name);
                    j++;
                }
            }
            for (i = 1; i <= 32; i++)
            {
                name = "COM" + i.ToString();
                bool found = false;
                if (allPorts != null)
                {
                    for (j = 0; j < allPorts.Length; j++)
                    {
                        // Exact comparison; the system names were upper-cased above, so a port
                        // reported in lower case is still found and not added twice.
                        if (name == allPorts[j])
                        {
                            found = true;
                            break;
                        }
                    }
                }
                if (!found)
                {
                    listbox.Items.Add(name);
                    j++;
                }
            }

            int inx = -1;
            for (i = 0; i < listbox.Items.Count; i++)
            {
                name = (String)listbox.Items[i];
                // Exact, case-sensitive match. Stored ports come from SelectedItem, so they are
                // spelt as in this list. An empty or unmatched name leaves the selection as it
                // was.
                if (name == selectedPort)
                    inx = i;
            }
            if (inx != -1)
                listbox.SelectedIndex = inx;

            listbox.Tag = null;
        }

        /// <summary>
        /// Pushes the smoke unit, an oil-temperature limit and the fast-test flag to a connected
        /// meter, then sends the weekly-check filter value. Returns without a message when the
        /// form, module, connection, settings or meter is missing.
        /// </summary>
        private void UpdateSettingsOnMeter()
        {
            if (mainForm == null)
                return;
            GasSettings settings = mainForm.getSettings();
            CGasMeter meter;
            CGlobal glb = mainForm.getGlobalModule();

            if (glb == null)
                return;
            if (!glb.IsDeviceConnected())
                return;

            if (settings == null)
                return;
            
            meter = mainForm.getMeter();
            if (meter == null)
                return;

            GTSmokeConfig cfg = new GTSmokeConfig();
            TestCondition cond = settings.testConditions;

            // Called first with cfg alone, then again with true after three fields are changed
            // below, the same pairing the WiFi save handlers use when writing.
            meter.ReqSmokeConfig(cfg);

            cfg.unit = settings.unitSmoke;
            // An undefined oil minimum is sent as 60. A defined one is cast to byte, which drops
            // any fraction, so 80 is sent as 80 and the limit must lie within 0 to 255.
            if (settings.testConditions.Oil.MinLimit == GTLimit.UNDEFINED)
                cfg.temperatureLimit = 60;
            else
                cfg.temperatureLimit = (byte)cond.Oil.MinLimit;
            cfg.fastTest = true;

            meter.ReqSmokeConfig(cfg, true);
            // The filter value comes from glb.gGasMeter's SmokeWeeklyCheckFilter and is passed by
            // ref with true, while the config above went through mainForm.getMeter().
            float weekCheckFilter = glb.gGasMeter.SmokeWeeklyCheckFilter.val;
            meter.ReqSetCalibWeeklyFilter(ref weekCheckFilter, true);
        }

        /// <summary>
        /// Adds the tab only if it is not already present, so repeated calls have no further
        /// effect.
        /// </summary>
        private void AddTab(TabControl control, TabPage tab)
        {
            if (!control.TabPages.Contains(tab))
                control.TabPages.Add(tab);
        }

        /// <summary>
        /// Removes the tab only if present, so repeated calls have no further effect.
        /// </summary>
        private void RemoveTab(TabControl control, TabPage tab)
        {
            if (control.TabPages.Contains(tab))
                control.TabPages.Remove(tab);
        }

        /// <summary>
        /// Refreshes the cached settings and hides the sub-tabs that the build and device type
        /// exclude.
        /// </summary>
        public virtual void onPageShow()
        {
            settings = mainForm.getSettings();

            applyRestrictions();
        }

        /// <summary>
        /// UK build: removes the vehicle-types sub-tab when Config hides non-smoke settings,
        /// otherwise removes the VTS sub-tab for units that are not gas analysers; the smoke-meter
        /// sub-tab is removed on every UK build. The interface sub-tab is removed on all builds.
        /// </summary>
        private void applyRestrictions()
        {
            settings = mainForm.getSettings();

            if (Config.IsBuildUK())
            {
                if (Config.IsHideNonSmokeMeterSettings())
                    RemoveTab(mainForm.tabsOption, mainForm.tabOptVehTypes);
                else
                if (!settings.isGasAnalyser)
                    RemoveTab(mainForm.tabsOption, mainForm.tabOptVTS);
                RemoveTab(mainForm.tabsOption, mainForm.tabOptSmokeMeter);
            }
            RemoveTab(mainForm.tabsOption, mainForm.tabOptVosaInterface);
        }

        /// <summary>
        /// Refreshes the vehicle database, saves the settings and pushes smoke options to the
        /// meter, then returns true whatever forceClose is, so the page never holds up closing.
        /// </summary>
        public virtual bool onPageClose(bool forceClose)
        {
            if (mainForm != null)
            {
                EmissionsDatabase carDb = mainForm.getEmissionDb();
                if (carDb != null)
                    carDb.Refresh();
            }
            // Settings are saved before the meter update reads them.
            SaveSettings();
            UpdateSettingsOnMeter();
            return true;
        }

        /// <summary>
        /// Stretches the options panel and tab control over the host page, then sizes the vehicle
        /// tree inside it and lines the four vehicle buttons up under it.
        /// </summary>
        public virtual void onPageResize()
        {
            if (mainForm == null)
                return;
            Panel control = mainForm.panOptMain;
            control.Left = 0;
            control.Top = 0;
            control.Width = tabPage.Width;
            control.Height = tabPage.Height;
            TabControl tabs = mainForm.tabsOption;
            tabs.Left = 0;
            tabs.Top = 0;
            tabs.Width = control.Width;
            tabs.Height = control.Height;
            TreeView view = mainForm.tvOptVehicles;
            // Uses the tree's left offset as the margin: with Left 8 and an 800-wide panel the
            // tree becomes 800 − 24 = 776 wide.
            view.Width = control.Width - view.Left * 3;
            // Leaves the left and top offsets plus 70 pixels for the buttons: Left 8, Top 8 and a
            // 600-high panel give 600 − 8 − 8 − 70 = 514.
            view.Height = control.Height - view.Left - view.Top - 70;
            // The buttons sit 6 pixels below the tree, and the update button's right edge lines up
            // with the tree's.
            mainForm.btnOptVehiclesAdd.Top = view.Bottom + 6;
            mainForm.btnOptVehiclesEdit.Top = view.Bottom + 6;
            mainForm.btnOptVehiclesDel.Top = view.Bottom + 6;
            mainForm.btnOptUpdateVehicleDb.Top = view.Bottom + 6;
            mainForm.btnOptUpdateVehicleDb.Left = view.Right - mainForm.btnOptUpdateVehicleDb.Width;
        }

        /// <summary>
        /// Toolbar callbacks from here to the last stub do nothing on this page.
        /// </summary>
        public virtual void onButtonNext()
        {

        }

        public virtual void onButtonPrev()
        {
        }

        public virtual void onButtonCancel()
        {
        }

        public virtual void onButtonHome()
        {
        }

        public virtual void onButtonPrint()
        {
        }

        public virtual void onButtonPageSetup()
        {
        }

        public virtual void onButtonReports()
        {
        }

        public virtual void onButtonMTSSub()
        {
        }

        public virtual void onButtonMTSPub()
        {
        }

        public virtual void onButtonEngineSpeed()
        {
        }

        /// <summary>
        /// Starts the dialog at the current template path and writes the chosen file back to the
        /// text box; SaveSettings later copies the box into settings.templateFile_Test.
        /// </summary>
        private void btnTemplateFileTestBrowse_Click(object sender, EventArgs e)
        {
            mainForm.OpenFileDialog1.Filter = "Html Files| *.htm *| All Files | *.*";
            mainForm.OpenFileDialog1.FileName = mainForm.txtOptGenTemplateFileTest.Text;
            if (mainForm.OpenFileDialog1.ShowDialog() == DialogResult.OK)
            {
                mainForm.txtOptGenTemplateFileTest.Text = mainForm.OpenFileDialog1.FileName;
            }
        }

        /// <summary>
        /// Imports a vehicle database file chosen by the user. The file is first checked with
        /// CorrectCsv, then copied over EmissionDb.dat in a folder under the parent of the program
        /// folder. Custom series from the database currently in memory are appended to the copy,
        /// and the database is then reloaded from it. If the dialog is cancelled, tmpFile stays
        /// empty and nothing happens.
        /// </summary>
        private void btnOptUpdateVehicleDb_Click(object sender, EventArgs e)
        {
            string tmpFile = "";
            // The path is built from the parent of the program folder, as GasSettings forms it.
            string path1 =
                new DirectoryInfo(Misc.ApplicationRootPath()).Parent.FullName +
                "\\ProgramData\\Gas Analyser AU WiFi\\" + "EmissionDb.dat";

            mainForm.OpenFileDialog1.Filter = "Dat Files| *.dat*| All Files | *.*";
            if (mainForm.OpenFileDialog1.ShowDialog() == DialogResult.OK)
            {
                // SafeFileName holds only the name; the folder is taken from FileName below and
                // the two are joined again.
                tmpFile = mainForm.OpenFileDialog1.SafeFileName;
            }

            bool updateCsvSucceeded;
            EmissionsDatabase eDb = mainForm.getEmissionDb();

            if (tmpFile != "")
            {
                string tmpFilePath = System.IO.Path.GetDirectoryName(mainForm.OpenFileDialog1.FileName);

                // CorrectCsv decides whether the file can be imported; a false result stops before
                // anything is copied.
                updateCsvSucceeded = mainForm.getEmissionDb().CorrectCsv((string)(tmpFilePath + "\\" + tmpFile));
                if (updateCsvSucceeded == false)
                {
                    Misc.DisplayErrorMsg("The database version you are trying to import is not compatible with this " +
                                         "software. Please restart the app to reload the original database.");
                }
                else
                {
                    try
                    {
                        // Overwrites the existing target file.
                        File.Copy(tmpFilePath + "\\" + tmpFile, path1, true);

                        EmissionsDatabase eCustomDb = mainForm.getEmissionDb();

                        StreamWriter csvEditor;
                        // true opens the copied file for appending, so the custom rows follow the
                        // imported ones.
                        csvEditor = new StreamWriter(path1, true);
                        for (int i = 0; i < eCustomDb.makes.Count; i += 1)
                        {
                            VehicleMake vM = eCustomDb.makes[i];
                            for (int ii = 0; ii < vM.models.Count; ii += 1)
                            {
                                VehicleModel vMo = vM.models[ii];
                                for (int iii = 0; iii < vMo.series.Count; iii += 1)
                                {
                                    VehicleSeries vSe = vMo.series[iii];
                                    if (vSe.Custom)
                                    {
                                        try
                                        {
                                            // Row layout, tab-separated: series type, make title,
                                            // model title, series title, custom flag, then the
                                            // condition fields from ToCsvLine.
                                            string csvLine = vSe.Type.ToString() + "\t" + vM.Title + "\t" + vMo.Title + "\t" + vSe.Title + "\t" +
                                                             vSe.Custom.ToString() + "\t" + vSe.Conditions.ToCsvLine("\t");
                                            csvEditor.WriteLine(csvLine);
                                        }
                                        catch
                                        {
                                            // A row that fails to format ends the loop over that
                                            // model's series; the other models still continue.
                                            break;
                                        }
                                    }
                                }
                            }
                        }

                        csvEditor.Close();

                        // The success message appears before Load reads the merged file; a failure
                        // in Load is still reported by the catch below.
                        Misc.DisplayInfoMsg("The new vehicle database successfully loaded.");
                        mainForm.tvOptVehicles.Refresh();

                        // Custom series were read from this database object above, before Load is
                        // called on it with the merged file; the tree is then rebuilt.
                        eCustomDb.Load(path1);
                        displayVehicles();
                    }
                    catch (Exception ex)
                    {
                        Misc.DisplayErrorMsg("Error: Failed to update DVSA vehicle database.", ex);
                    }
                }
            }
        }

        /// <summary>
        /// Copies each chosen file into the certs folder under the program root, overwriting
        /// same-named files. The first failure shows a message and stops the remaining copies.
        /// </summary>
        private void btnOptMTSKeysBrowse_Click(object sender, EventArgs e)
        {
            if (mainForm.OpenFileDialog2.ShowDialog() == DialogResult.OK)
            {
                // Names only; they all come from the one folder taken from FileName.
                String[] tmpFile = mainForm.OpenFileDialog2.SafeFileNames;
                string tmpFilePath = System.IO.Path.GetDirectoryName(mainForm.OpenFileDialog2.FileName);
                foreach (String fs in tmpFile)
                {
                    try
                    {
                        File.Copy(tmpFilePath + "\\" + fs, Misc.ApplicationRootPath() + SUBDIR_CERTS + fs, true);
                    }
                    catch (IOException)
                    {
                        // Any IOException gets this fixed text; other exceptions show their own
                        // details below.
                        Misc.DisplayErrorMsg("Installation file error: The destination folder already has MTS certificates.");
                        break;
                    }
                    catch (Exception ex)
                    {
                        Misc.DisplayErrorMsg("Installation file error:", ex);
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// Runs the installer from the certs folder with elevation requested through the runas
        /// verb, and restores the current directory to the program root whatever happens.
        /// </summary>
        private void btnOptMTSKeysInstall_Click(object sender, EventArgs e)
        {
            // Path.Combine with one argument returns it as given.
            System.String location = Path.Combine((Misc.ApplicationRootPath() + SUBDIR_CERTS) );
            ProcessStartInfo process = new ProcessStartInfo();
            try
            {
                // The executable is named without a folder, so the current directory is moved to
                // the certs folder first.
                Directory.SetCurrentDirectory(location);
                process.FileName = "AmazonAutomationV2.exe";
                process.UseShellExecute = true;
                // With UseShellExecute, the runas verb asks Windows for elevation; declining the
                // prompt throws, and the catch reports it.
                process.Verb = "runas";
                Process Process = System.Diagnostics.Process.Start(process);
            }
            catch (Exception ex)
            {
                Misc.DisplayErrorMsg("Installation file error:", ex);
            }
            finally
            {
                // Restored in finally, so later relative paths resolve from the program root even
                // after a failure.
                Directory.SetCurrentDirectory(Misc.ApplicationRootPath());
            }
        }

        /// <summary>
        /// Rearranges the first meter's WiFi fields for the chosen mode. Index 1 locks them to
        /// fixed direct-connection values; index 0 unlocks them for router use and may list nearby
        /// access points.
        /// </summary>
        private void cbWCWiFiMode_SelectedIndexChanged(object sender, EventArgs e)
        {
            globalMod = mainForm.getGlobalModule();
            wifiNet = new Wifi();
            List<AccessPoint> access_points;
            try
            {
                // The scan runs before the Tag check, so a failed scan shows its message and
                // returns even when the index was set in code.
                access_points = wifiNet.GetAccessPoints();
            }
            catch (Exception)
            {
                Misc.MsgBox("Your computer is not connected to WiFi. Please turn WiFi on and try again.");
                return;
            }

            if (mainForm.cbWCWiFiMode.Tag != null)
                return;
            if (mainForm.cbWCWiFiMode.SelectedIndex == 1)
            {
                mainForm.cbWCSSID.Enabled = false;
                mainForm.chkWCMACAddr.Enabled = true;
                mainForm.cbWCSSID.Items.Clear();
                
                if (globalMod != null && globalMod.IsDeviceConnected())
                {
                    mainForm.cbWCSSID.Text = (settings.isGasAnalyser ? "AUTOGAS" : "AUTOSMOKE") + globalMod.gGasMeter.DeviceSerialNo;
                }
                
                mainForm.groupBox13.Visible = false;
                mainForm.label137.Visible = false;
                mainForm.cbWCSecureType.Visible = false;
                mainForm.label138.Visible = false;
                mainForm.txtWCPassword.Visible = false;

                mainForm.cbWCSecureType.Enabled = false;
                mainForm.txtWCPassword.Enabled = false;
                mainForm.gbIP.Enabled = false;
                mainForm.gbMask.Enabled = false;
                mainForm.gbGateway.Enabled = false;
                mainForm.txtWCTCPIPPort.Enabled = false;
                mainForm.txtWCWiFiCh.Enabled = false;

                // The fixed password text depends on whether the unit measures gas.
                if (settings.isGasAnalyser || settings.isCombo)
                    mainForm.txtWCPassword.Text = "<GAS_WIFI_PASSWORD>";
                else
                    mainForm.txtWCPassword.Text = "<SMOKE_WIFI_PASSWORD>";
                mainForm.cbWCSecureType.SelectedIndex = 2;
                mainForm.IP1.Text = "10";
                mainForm.IP2.Text = "10";
                mainForm.IP3.Text = "10";
                mainForm.IP4.Text = "10";
                mainForm.Mask1.Text = "255";
                mainForm.Mask2.Text = "255";
                mainForm.Mask3.Text = "255";
                mainForm.Mask4.Text = "0";
                mainForm.GW1.Text = "10";
                mainForm.GW2.Text = "10";
                mainForm.GW3.Text = "10";
                mainForm.GW4.Text = "10";
                mainForm.txtWCTCPIPPort.Text = "3017";
            }
            else
            {
                mainForm.chkWCMACAddr.Enabled = false;
                mainForm.groupBox13.Visible = true;
                mainForm.label137.Visible = true;
                mainForm.cbWCSecureType.Visible = true;
                mainForm.label138.Visible = true;
                mainForm.txtWCPassword.Visible = true;

                mainForm.cbWCSSID.Enabled = true;
                // If the saved mode is via access point, the saved SSID is restored; otherwise the
                // box is emptied and filled from the scan.
                if (settings.wifimode == WiFiModes.ViaAP)
                    mainForm.cbWCSSID.Text = settings.ssidgas;
                else
                {
                    mainForm.cbWCSSID.Text = "";
                    foreach (AccessPoint access_point in access_points)
                    {
                        ListViewItem listItem = new ListViewItem(access_point.Name);
                        listItem.SubItems.Add(access_point.SignalStrength.ToString() + "'''");
                        listItem.Tag = access_point;

                        // Device-hosted networks, whose names contain AUTOGAS or AUTOSMOKE, are
                        // left out, and a network with an empty name is listed as "Hidden
                        // Network".
                        if (!access_point.Name.Contains("AUTOGAS") &&
                            !access_point.Name.Contains("AUTOSMOKE"))
                            if (access_point.Name == "")
                            {
                                mainForm.cbWCSSID.Items.Add("Hidden Network");
                            }
                            else
                            {
                                mainForm.cbWCSSID.Items.Add(access_point.Name);
                            }
                    }
                }
                mainForm.cbWCSecureType.Enabled = true;
                // Security is cleared to -1, which btnWCSave_Click refuses, so the user must pick
                // one again.
                mainForm.cbWCSecureType.SelectedIndex = -1;
                mainForm.txtWCPassword.Enabled = true;
                mainForm.txtWCPassword.Text = "";
                mainForm.gbIP.Enabled = true;
                mainForm.gbMask.Enabled = true;
                mainForm.gbGateway.Enabled = true;
                mainForm.txtWCTCPIPPort.Enabled = true;
                mainForm.txtWCWiFiCh.Enabled = true;
            }
        }

        /// <summary>
        /// Rescans on every click and replaces the list, with the same name filter as the mode
        /// handler.
        /// </summary>
        private void cbWCSSID_Click(object sender, EventArgs e)
        {

            wifiNet = new Wifi();
            List<AccessPoint> access_points;
            try
            {
                access_points = wifiNet.GetAccessPoints();
            }
            catch (Exception)
            {
                Misc.MsgBox("Your computer is not connected to WiFi. Please turn WiFi on and try again.");
                return;
            }

            mainForm.cbWCSSID.Items.Clear();

            foreach (AccessPoint access_point in access_points)
            {
                ListViewItem listItem = new ListViewItem(access_point.Name);
                listItem.SubItems.Add(access_point.SignalStrength.ToString() + "'''");
                listItem.Tag = access_point;
                            
                if (!access_point.Name.Contains("AUTOGAS") &&
                !access_point.Name.Contains("AUTOSMOKE"))
                    if (access_point.Name == "")
                    {
                        mainForm.cbWCSSID.Items.Add("Hidden Network");
                    }
                    else
                    {
                        mainForm.cbWCSSID.Items.Add(access_point.Name);
                    }
            }
        }

        /// <summary>
        /// Shows or hides the port and channel fields with the check box, behind the usual Tag
        /// guard.
        /// </summary>
        private void chkWCAdvancedS_CheckedChanged(object sender, EventArgs e)
        {
            if (mainForm.chkWCAdvancedS.Tag != null)
                return;
            mainForm.txtWCTCPIPPort.Visible = mainForm.chkWCAdvancedS.Checked;
            mainForm.label139.Visible = mainForm.chkWCAdvancedS.Checked;
            mainForm.txtWCWiFiCh.Visible = mainForm.chkWCAdvancedS.Checked;
            mainForm.label145.Visible = mainForm.chkWCAdvancedS.Checked;
        }

        /// <summary>
        /// Discards edits by reading the first meter's WiFi and TCP/IP settings again and refilling
        /// the fields.
        /// </summary>
        private void btnWCCancel_Click(object sender, EventArgs e)
        {
            WiFiConfig cfgWF = new WiFiConfig();
            TCPIPConfig cfgIP = new TCPIPConfig();
            globalMod = mainForm.getGlobalModule();
            LoadingWindow waitingWindow = new LoadingWindow();
            
            // Without a connected device cfgWF and cfgIP stay as constructed, and the fields are
            // filled from those values.
            if (globalMod != null)
            {
                if (globalMod.IsDeviceConnected())
                {
                    mainForm.tabOptWiFiSettings.Hide();
                    waitingWindow.Show();
                    globalMod.gGasMeter.ReqGAWiFiSettings(cfgWF, settings.isGasAnalyser);
                    globalMod.gGasMeter.ReqGATCPIPSettings(cfgIP, settings.isGasAnalyser);
                }
            }
            
            // Mode and SSID follow the same mapping as onPageInit.
            if (cfgWF.mode == WiFiModes.ViaAP)
            {
                mainForm.cbWCWiFiMode.SelectedIndex = 0;
            }
            else
            {
                mainForm.cbWCWiFiMode.SelectedIndex = 1;
                mainForm.cbWCSSID.Enabled = false;
            }
            if (cfgWF.mode == WiFiModes.ViaAP)
            {
                mainForm.cbWCSSID.Text = cfgWF.ssid;
            }
            else
            {
                if (globalMod != null && globalMod.IsDeviceConnected())
                    mainForm.cbWCSSID.Text = (settings.isGasAnalyser ? "AUTOGAS" : "AUTOSMOKE") + globalMod.gGasMeter.DeviceSerialNo;
            }
            switch (cfgWF.auth)
            {
                case AuthTypes.AuthWEPSHARED:
                    mainForm.cbWCSecureType.SelectedIndex = 1;
                    break;
                case AuthTypes.AuthWPA2PSK:
                    mainForm.cbWCSecureType.SelectedIndex = 2;
                    break;
                case AuthTypes.AuthWPA2MIXED:
                    mainForm.cbWCSecureType.SelectedIndex = 3;
                    break;
                default:
                    mainForm.cbWCSecureType.SelectedIndex = 0;
                    break;
            }

            // The sub-tab is shown and the loading window closed before the text fields are
            // filled.
            mainForm.tabOptWiFiSettings.Show();
            waitingWindow.Close();

            mainForm.txtWCPassword.Text = cfgWF.wifipassword;
            // ip, ipmask and gw must each split on '.' into at least four parts, or the indexing
            // throws.
            mainForm.IP1.Text = (cfgIP.ip.Split('.'))[0];
            mainForm.IP2.Text = (cfgIP.ip.Split('.'))[1];
            mainForm.IP3.Text = (cfgIP.ip.Split('.'))[2];
            mainForm.IP4.Text = (cfgIP.ip.Split('.'))[3];
            mainForm.Mask1.Text = (cfgIP.ipmask.Split('.'))[0];
            mainForm.Mask2.Text = (cfgIP.ipmask.Split('.'))[1];
            mainForm.Mask3.Text = (cfgIP.ipmask.Split('.'))[2];
            mainForm.Mask4.Text = (cfgIP.ipmask.Split('.'))[3];
            mainForm.GW1.Text = (cfgIP.gw.Split('.'))[0];
            mainForm.GW2.Text = (cfgIP.gw.Split('.'))[1];
            mainForm.GW3.Text = (cfgIP.gw.Split('.'))[2];
            mainForm.GW4.Text = (cfgIP.gw.Split('.'))[3];
            mainForm.txtWCTCPIPPort.Text = cfgIP.port;
            mainForm.txtWCWiFiCh.Text = Convert.ToString(cfgWF.wifichannel);
        }

        /// <summary>
        /// Restores the first meter's WiFi settings to factory defaults. Allowed only over a COM
        /// link and with a device connected.
        /// </summary>
        private void btnWCResetDefault_Click(object sender, EventArgs e)
        {
            // Changing WiFi settings over the WiFi link itself is refused.
            if (settings.connectionType != Channels.COM)
            {
                Misc.DisplayInfoMsg("WiFi and TCP/IP settings can only be changed while connected via RS232. Please " +
                    "connect the device via RS232 and retry.");
                return;
            }
            globalMod = mainForm.getGlobalModule();
            // A null module does nothing and shows no message.
            if (globalMod == null)
            {

            }
            else
            {
                if (globalMod.IsDeviceConnected())
                {
                    GasCode retCode = globalMod.gGasMeter.ReqResetWiFiSettings(settings.isGasAnalyser);
                    if (retCode == GasCode.Accepted)
                    {
                        // On OK the module is restarted and the form is shown in locked direct
                        // mode; otherwise only a note says the change waits for a device restart.
                        if (Misc.MsgBox("Default wifi configurations will be saved to the device after the WiFi module is restarted.") == MsgBoxResult.Ok)
                        {
                            globalMod.gGasMeter.ReqRestartGAWiFiModule(settings.isGasAnalyser);
                            Misc.DisplayInfoMsg("Wifi module is restarting... WiFi configurations has been set to factory defaults.");
							// If the index changes, this raises cbWCWiFiMode_SelectedIndexChanged,
							// which rescans and sets the direct-mode fields before the lines below
							// run.
							mainForm.cbWCWiFiMode.SelectedIndex = 1;
                            if (globalMod != null && globalMod.IsDeviceConnected())
                            {
                                mainForm.cbWCSSID.Text = (settings.isGasAnalyser ? "AUTOGAS" : "AUTOSMOKE") + globalMod.gGasMeter.DeviceSerialNo;
                            }
                            mainForm.cbWCSSID.Enabled = false;
                            mainForm.groupBox13.Visible = false;
                            mainForm.label137.Visible = false;
                            mainForm.cbWCSecureType.Visible = false;
                            mainForm.label138.Visible = false;
                            mainForm.txtWCPassword.Visible = false;
                            mainForm.cbWCSecureType.Enabled = false;
                            mainForm.txtWCPassword.Enabled = false;
                            mainForm.gbIP.Enabled = false;
                            mainForm.gbMask.Enabled = false;
                            mainForm.gbGateway.Enabled = false;
                            mainForm.txtWCTCPIPPort.Enabled = false;
                            mainForm.txtWCWiFiCh.Enabled = false;
                        }
                        else
                        {
                            Misc.MsgBox("The new settings will take effect whenever the device is restarted.");
                        }
                    }
                    else
                    {
                        Misc.MsgBox("An error occurred while setting wifi settings to factory defaults.");
                    }
                }
                else
                {
                    Misc.DisplayErrorMsg("No device is connected. Please connect to a device first.");
                }
            }
        }

        /// <summary>
        /// Validates the first meter's WiFi form, asks for confirmation, builds the WiFi and TCP/IP
        /// configs from the fields, sends them, and offers a module restart so they take effect.
        /// </summary>
        private void btnWCSave_Click(object sender, EventArgs e)
        {
            WiFiConfig cfgWF = new WiFiConfig();
            TCPIPConfig cfgIP = new TCPIPConfig();
            globalMod = mainForm.getGlobalModule();

            // Each check below returns on failure, in this order: COM link, a chosen security
            // type, a password unless security index 0, then non-empty address, mask and gateway
            // octets.
            if (settings.connectionType != Channels.COM)
            {
                Misc.DisplayInfoMsg("WiFi and TCP/IP settings can only be changed while connected via RS232. Please " +
                    "connect the device via RS232 and retry.");
                return;
            }
            if (mainForm.cbWCSecureType.SelectedIndex == -1)
            {
                Misc.MsgBox("Please select a valid Secure Type to connect with the WiFi network.", MsgBoxStyle.Exclamation);
                mainForm.cbWCSecureType.Focus();
                mainForm.cbWCSecureType.DroppedDown = true;
                return;
            }
            // Index 0 is the only security choice that needs no password.
            if (mainForm.cbWCSecureType.SelectedIndex != 0)
            {
                if (mainForm.txtWCPassword.Text == "")
                {
                    Misc.MsgBox("Please enter a password to connect to wifi network.", MsgBoxStyle.Exclamation);
                    mainForm.txtWCPassword.Focus();
                    return;
                }
            }
            if (mainForm.IP1.Text == "" || mainForm.IP2.Text == "" || mainForm.IP3.Text == "" || mainForm.IP4.Text == "")
            {
                Misc.MsgBox("Please enter a valid IP address.", MsgBoxStyle.Exclamation);
                return;
            }
            if (mainForm.Mask1.Text == "" || mainForm.Mask2.Text == "" || mainForm.Mask3.Text == "" || mainForm.Mask4.Text == "")
            {
                Misc.MsgBox("Please enter a valid mask.", MsgBoxStyle.Exclamation);
                return;
            }
            if (mainForm.GW1.Text == "" || mainForm.GW2.Text == "" || mainForm.GW3.Text == "" || mainForm.GW4.Text == "")
            {
                Misc.MsgBox("Please enter a valid gateway.", MsgBoxStyle.Exclamation);
                return;
            }

            // Confirmation before setting new config
            if (Misc.MsgBox("New wifi configurations will change how the device will connect to the PC software. Please double-check settings and press OK.", MsgBoxStyle.OkCancel) == MsgBoxResult.Ok)
            {
                // Store wifi configuration to wifi configuration object
                cfgWF.mode = (WiFiModes)((byte)mainForm.cbWCWiFiMode.SelectedIndex);
                // The SSID is the box text, so a typed name and the direct-mode name are both sent
                // as shown.
                cfgWF.ssid = mainForm.cbWCSSID.Text;
                // The (byte) casts mirror the index mappings used when the page loads.
                cfgWF.auth = (AuthTypes)((byte)mainForm.cbWCSecureType.SelectedIndex);
                cfgWF.wifipassword = mainForm.txtWCPassword.Text;
                // Convert.ToInt32 throws on an empty or non-numeric channel box; the box is filled
                // when the sub-tab loads.
                cfgWF.wifichannel = Convert.ToInt32(mainForm.txtWCWiFiCh.Text);

                cfgIP.ip = mainForm.IP1.Text
                           + "." + mainForm.IP2.Text + "." + mainForm.IP3.Text + "." + mainForm.IP4.Text;
                cfgIP.ipmask = mainForm.Mask1.Text
                           + "." + mainForm.Mask2.Text + "." + mainForm.Mask3.Text + "." + mainForm.Mask4.Text;
                cfgIP.gw = mainForm.GW1.Text
                           + "." + mainForm.GW2.Text + "." + mainForm.GW3.Text + "." + mainForm.GW4.Text;
                cfgIP.port = mainForm.txtWCTCPIPPort.Text;
                

                if (globalMod != null)
                {
                    if (globalMod.IsDeviceConnected())
                    {
                        // Set flag on whether to change device's default MAC address or not
                        globalMod.gGasMeter.AssignNewMAC = mainForm.chkWCMACAddr.Checked;

                        // Only a Rejected code stops here; any other code counts as sent. Both
                        // sends use the three-argument form with true.
                        if (globalMod.gGasMeter.ReqGAWiFiSettings(cfgWF, settings.isGasAnalyser, true) == GasCode.Rejected)
                        {
                            Misc.DisplayInfoMsg("Could not set wifi settings in the device.");
                            return;
                        }
                        if (globalMod.gGasMeter.ReqGATCPIPSettings(cfgIP, settings.isGasAnalyser, true) == GasCode.Rejected)
                        {
                            Misc.DisplayInfoMsg("Could not set tcp/ip settings in the device.");
                            return;
                        }

                        if (Misc.MsgBox("New wifi configurations will be saved to the device after WiFi module is restarted.") == MsgBoxResult.Ok)
                        {
                            globalMod.gGasMeter.ReqRestartGAWiFiModule(settings.isGasAnalyser);
                            // After a restart the expected socket is 3017 for a gas analyser and
                            // 3016 otherwise.
                            settings.tcpsocket = settings.isGasAnalyser ? "3017" : "3016";
                            Misc.DisplayInfoMsg("Wifi module is restarting... New WiFi configurations has been set " +
                                "in the device successfully.");
                        }
                        else
                        {
                            Misc.MsgBox("The new settings will take effect whenever the device is restarted.");
                        }
                    }
                    else
                    {
                        Misc.DisplayErrorMsg("No device is connected. Please connect to a device first.");
                    }
                }
            }
        }



        /// <summary>
        /// Restarts the first meter's WiFi module. Over a WiFi link the connection goes down with
        /// it, so the app disconnects, marks itself offline and returns to the connection page.
        /// </summary>
        private void btnWCRestart_Click(object sender, EventArgs e)
        {
            globalMod = mainForm.getGlobalModule();
            if (globalMod == null)
            {

            }
            else
            {
                if (globalMod.IsDeviceConnected())
                {
                    globalMod.gGasMeter.ReqRestartGAWiFiModule(settings.isGasAnalyser);
                    if (settings.connectionType == Channels.WIFI)
                    {
                        Misc.DisplayInfoMsg("Wifi module is restarting. Please wait for few seconds and " +
                            "reconnect.");
                        globalMod.Disconnect();
                        globalMod.gIsOffline = true;
                        mainForm.btnConConnect.Text = "Connect";
                        mainForm.UIShowPage(mainForm.pageConnection);
                    }
                    else
                    {
                        Misc.DisplayInfoMsg("Wifi module is restarting.");
                    }
                }
                else
                {
                    Misc.DisplayErrorMsg("No device is connected. Please connect to a device first.");
                }
            }
        }

        /// <summary>
        /// First address octet. Empty text is ignored so the box can be cleared; non-numeric text,
        /// 0 or a value above 255 shows a message, clears the box and refocuses it. Clearing raises
        /// TextChanged again, which the empty check passes over.
        /// </summary>
        private void IP1_TextChanged(object sender, EventArgs e)
        {
            string input = mainForm.IP1.Text;
            if (input != "")
            {
                int x;
                try
                {
                    x = int.Parse(input);
                }
                catch
                {
                    MessageBox.Show("Input should be numeric.");
                    mainForm.IP1.Clear();
                    mainForm.IP1.Focus();
                    return;
                }
                if (x == 0 || x > 255)
                {
                    MessageBox.Show("Input value should be between 1 - 255");
                    mainForm.IP1.Clear();
                    mainForm.IP1.Focus();
                }
            }
        }

        /// <summary>
        /// Second address octet accepts 0 to 255; only non-numeric text or values above 255 are
        /// rejected.
        /// </summary>
        private void IP2_TextChanged(object sender, EventArgs e)
        {
            string input = mainForm.IP2.Text;
            if (input != "")
            {
                int x;
                try
                {
                    x = int.Parse(input);
                }
                catch
                {
                    MessageBox.Show("Input should be numeric.");
                    mainForm.IP2.Clear();
                    mainForm.IP2.Focus();
                    return;
                }
                if (x > 255)
                {
                    MessageBox.Show("Input value should be between 0 - 255");
                    mainForm.IP2.Clear();
                    mainForm.IP2.Focus();
                }
            }
        }

        /// <summary>
        /// Third address octet, same 0 to 255 rule as the second.
        /// </summary>
        private void IP3_TextChanged(object sender, EventArgs e)
        {
            string input = mainForm.IP3.Text;
            if (input != "")
            {
                int x;
                try
                {
                    x = int.Parse(input);
                }
                catch
                {
                    MessageBox.Show("Input should be numeric.");
                    mainForm.IP3.Clear();
                    mainForm.IP3.Focus();
                    return;
                }
                if (x > 255)
                {
                    MessageBox.Show("Input value should be between 0 - 255");
                    mainForm.IP3.Clear();
                    mainForm.IP3.Focus();
                }
            }
        }

        /// <summary>
        /// Fourth address octet rejects 0 like the first, so 1 to 255; "0" or "256" is cleared.
        /// </summary>
        private void IP4_TextChanged(object sender, EventArgs e)
        {
            string input = mainForm.IP4.Text;
            if (input != "")
            {
                int x;
                try
                {
                    x = int.Parse(input);
                }
                catch
                {
                    MessageBox.Show("Input should be numeric.");
                    mainForm.IP4.Clear();
                    mainForm.IP4.Focus();
                    return;
                }
                if (x == 0 || x > 255)
                {
                    MessageBox.Show("Input value should be between 1 - 255");
                    mainForm.IP4.Clear();
                    mainForm.IP4.Focus();
                }
            }
        }

        /// <summary>
        /// First mask octet: 1 to 255.
        /// </summary>
        private void Mask1_TextChanged(object sender, EventArgs e)
        {
            string input = mainForm.Mask1.Text;
            if (input != "")
            {
                int x;
                try
                {
                    x = int.Parse(input);
                }
                catch
                {
                    MessageBox.Show("Input should be numeric.");
                    mainForm.Mask1.Clear();
                    mainForm.Mask1.Focus();
                    return;
                }
                if (x == 0 || x > 255)
                {
                    MessageBox.Show("Input value should be between 1 - 255");
                    mainForm.Mask1.Clear();
                    mainForm.Mask1.Focus();
                }
            }
        }

        /// <summary>
        /// Second mask octet also rejects 0: 1 to 255.
        /// </summary>
        private void Mask2_TextChanged(object sender, EventArgs e)
        {
            string input = mainForm.Mask2.Text;
            if (input != "")
            {
                int x;
                try
                {
                    x = int.Parse(input);
                }
                catch
                {
                    MessageBox.Show("Input should be numeric.");
                    mainForm.Mask2.Clear();
                    mainForm.Mask2.Focus();
                    return;
                }
                if (x == 0 || x > 255)
                {
                    MessageBox.Show("Input value should be between 1 - 255");
                    mainForm.Mask2.Clear();
                    mainForm.Mask2.Focus();
                }
            }
        }

        /// <summary>
        /// Third mask octet: 0 to 255.
        /// </summary>
        private void Mask3_TextChanged(object sender, EventArgs e)
        {
            string input = mainForm.Mask3.Text;
            if (input != "")
            {
                int x;
                try
                {
                    x = int.Parse(input);
                }
                catch
                {
                    MessageBox.Show("Input should be numeric.");
                    mainForm.Mask3.Clear();
                    mainForm.Mask3.Focus();
                    return;
                }
                if (x > 255)
                {
                    MessageBox.Show("Input value should be between 0 - 255");
                    mainForm.Mask3.Clear();
                    mainForm.Mask3.Focus();
                }
            }
        }

        /// <summary>
        /// Fourth mask octet: 0 to 255, so the direct-mode value 0 is accepted.
        /// </summary>
        private void Mask4_TextChanged(object sender, EventArgs e)
        {
            string input = mainForm.Mask4.Text;
            if (input != "")
            {
                int x;
                try
                {
                    x = int.Parse(input);
                }
                catch
                {
                    MessageBox.Show("Input should be numeric.");
                    mainForm.Mask4.Clear();
                    mainForm.Mask4.Focus();
                    return;
                }
                if (x > 255)
                {
                    MessageBox.Show("Input value should be between 0 - 255");
                    mainForm.Mask4.Clear();
                    mainForm.Mask4.Focus();
                }
            }
        }

        /// <summary>
        /// First gateway octet: 1 to 255.
        /// </summary>
        private void GW1_TextChanged(object sender, EventArgs e)
        {
            string input = mainForm.GW1.Text;
            if (input != "")
            {
                int x;
                try
                {
                    x = int.Parse(input);
                }
                catch
                {
                    MessageBox.Show("Input should be numeric.");
                    mainForm.GW1.Clear();
                    mainForm.GW1.Focus();
                    return;
                }
                if (x == 0 || x > 255)
                {
                    MessageBox.Show("Input value should be between 1 - 255");
                    mainForm.GW1.Clear();
                    mainForm.GW1.Focus();
                }
            }
        }

        /// <summary>
        /// Second gateway octet: 0 to 255.
        /// </summary>
        private void GW2_TextChanged(object sender, EventArgs e)
        {
            string input = mainForm.GW2.Text;
            if (input != "")
            {
                int x;
                try
                {
                    x = int.Parse(input);
                }
                catch
                {
                    MessageBox.Show("Input should be numeric.");
                    mainForm.GW2.Clear();
                    mainForm.GW2.Focus();
                    return;
                }
                if (x > 255)
                {
                    MessageBox.Show("Input value should be between 0 - 255");
                    mainForm.GW2.Clear();
                    mainForm.GW2.Focus();
                }
            }
        }

        /// <summary>
        /// Third gateway octet: 0 to 255.
        /// </summary>
        private void GW3_TextChanged(object sender, EventArgs e)
        {
            string input = mainForm.GW3.Text;
            if (input != "")
            {
                int x;
                try
                {
                    x = int.Parse(input);
                }
                catch
                {
                    MessageBox.Show("Input should be numeric.");
                    mainForm.GW3.Clear();
                    mainForm.GW3.Focus();
                    return;
                }
                if (x > 255)
                {
                    MessageBox.Show("Input value should be between 0 - 255");
                    mainForm.GW3.Clear();
                    mainForm.GW3.Focus();
                }
            }
        }

        /// <summary>
        /// Fourth gateway octet: 0 to 255.
        /// </summary>
        private void GW4_TextChanged(object sender, EventArgs e)
        {
            string input = mainForm.GW4.Text;
            if (input != "")
            {
                int x;
                try
                {
                    x = int.Parse(input);
                }
                catch
                {
                    MessageBox.Show("Input should be numeric.");
                    mainForm.GW4.Clear();
                    mainForm.GW4.Focus();
                    return;
                }
                if (x > 255)
                {
                    MessageBox.Show("Input value should be between 0 - 255");
                    mainForm.GW4.Clear();
                    mainForm.GW4.Focus();
                }
            }
        }

        /// <summary>
        /// Each Leave handler selects the whole text of its box as focus moves away.
        /// </summary>
        private void IP1_Leave(object sender, EventArgs e)
        {
            mainForm.IP1.SelectAll();
        }

        private void IP2_Leave(object sender, EventArgs e)
        {
            mainForm.IP2.SelectAll();
        }

        private void IP3_Leave(object sender, EventArgs e)
        {
            mainForm.IP3.SelectAll();
        }

        private void IP4_Leave(object sender, EventArgs e)
        {
            mainForm.IP4.SelectAll();
        }

        private void Mask1_Leave(object sender, EventArgs e)
        {
            mainForm.Mask1.SelectAll();
        }

        private void Mask2_Leave(object sender, EventArgs e)
        {
            mainForm.Mask2.SelectAll();
        }

        private void Mask3_Leave(object sender, EventArgs e)
        {
            mainForm.Mask3.SelectAll();
        }

        private void Mask4_Leave(object sender, EventArgs e)
        {
            mainForm.Mask4.SelectAll();
        }

        private void GW1_Leave(object sender, EventArgs e)
        {
            mainForm.GW1.SelectAll();
        }

        private void GW2_Leave(object sender, EventArgs e)
        {
            mainForm.GW2.SelectAll();
        }

        private void GW3_Leave(object sender, EventArgs e)
        {
            mainForm.GW3.SelectAll();
        }

        private void GW4_Leave(object sender, EventArgs e)
        {
            mainForm.GW4.SelectAll();
        }

        /// <summary>
        /// Counterpart of cbWCWiFiMode_SelectedIndexChanged for the second meter: the same
        /// scan-then-Tag order, direct mode locks the fields to fixed values with port 3016, and
        /// router mode unlocks them.
        /// </summary>
        private void cbSmokeWiFiMode_SelectedIndexChanged(object sender, EventArgs e)
        {
            globalMod = mainForm.getGlobalModule();
            wifiNet = new Wifi();
            List<AccessPoint> access_points;
            try
            {
                access_points = wifiNet.GetAccessPoints();
            }
            catch (Exception)
            {
                Misc.MsgBox("Your computer is not connected to WiFi. Please turn WiFi on and try again.");
                return;
            }

            if (mainForm.cbSmokeWiFiMode.Tag != null)
                return;
            if (mainForm.cbSmokeWiFiMode.SelectedIndex == 1)
            {
                mainForm.cbSmokeSSID.Enabled = false;
                mainForm.chkSmokeMACAddr.Enabled = true;
                mainForm.cbSmokeSSID.Items.Clear();

                // The direct-mode SSID is filled only on combo units, from the second meter's
                // serial.
                if (globalMod != null && globalMod.IsDeviceConnected() && settings.isCombo)
                {
                    mainForm.cbSmokeSSID.Text = "AUTOSMOKE" + globalMod.gGasMeter2.DeviceSerialNo;
                }
                
                mainForm.gbSmokeTCP.Visible = false;
                mainForm.label170.Visible = false;
                mainForm.cbSmokeSecureType.Visible = false;
                mainForm.label169.Visible = false;
                mainForm.txtSmokePassword.Visible = false;

                mainForm.cbSmokeSecureType.Enabled = false;
                mainForm.txtSmokePassword.Enabled = false;
                mainForm.gbSmokeIP.Enabled = false;
                mainForm.gbSmokeMask.Enabled = false;
                mainForm.gbSmokeGateway.Enabled = false;
                mainForm.txtSmokeTCPIPPort.Enabled = false;
                mainForm.txtSmokeWiFiCh.Enabled = false;

                mainForm.txtSmokePassword.Text = "<SMOKE_WIFI_PASSWORD>";
                mainForm.cbSmokeSecureType.SelectedIndex = 2;
                mainForm.SmokeIP1.Text = "10";
                mainForm.SmokeIP2.Text = "10";
                mainForm.SmokeIP3.Text = "10";
                mainForm.SmokeIP4.Text = "10";
                mainForm.SmokeMask1.Text = "255";
                mainForm.SmokeMask2.Text = "255";
                mainForm.SmokeMask3.Text = "255";
                mainForm.SmokeMask4.Text = "0";
                mainForm.SmokeGW1.Text = "10";
                mainForm.SmokeGW2.Text = "10";
                mainForm.SmokeGW3.Text = "10";
                mainForm.SmokeGW4.Text = "10";
                mainForm.txtSmokeTCPIPPort.Text = "3016";
            }
            else
            {
                mainForm.chkSmokeMACAddr.Enabled = false;
                mainForm.gbSmokeTCP.Visible = true;
                mainForm.label170.Visible = true;
                mainForm.cbSmokeSecureType.Visible = true;
                mainForm.label169.Visible = true;
                mainForm.txtSmokePassword.Visible = true;
                
                mainForm.cbSmokeSSID.Enabled = true;

                // Router mode reads settings.wifimode and settings.ssidgas, the same saved values
                // the first meter's handler reads.
                if (settings.wifimode == WiFiModes.ViaAP)
                    mainForm.cbSmokeSSID.Text = settings.ssidgas;
                else
                {
                    mainForm.cbSmokeSSID.Text = "";
                    foreach (AccessPoint access_point in access_points)
                    {
                        ListViewItem listItem = new ListViewItem(access_point.Name);
                        listItem.SubItems.Add(access_point.SignalStrength.ToString() + "'''");
                        listItem.Tag = access_point;
                                    
                        if (!access_point.Name.Contains("AUTOGAS") &&
                        !access_point.Name.Contains("AUTOSMOKE"))
                            if (access_point.Name == "")
                            {
                                mainForm.cbSmokeSSID.Items.Add("Hidden Network");
                            }
                            else
                            {
                                mainForm.cbSmokeSSID.Items.Add(access_point.Name);
                            }
                    }
                }
                mainForm.cbSmokeSecureType.Enabled = true;
                mainForm.cbSmokeSecureType.SelectedIndex = -1;
                mainForm.txtSmokePassword.Enabled = true;
                mainForm.txtSmokePassword.Text = "";
                mainForm.gbSmokeIP.Enabled = true;
                mainForm.gbSmokeMask.Enabled = true;
                mainForm.gbSmokeGateway.Enabled = true;
                mainForm.txtSmokeTCPIPPort.Enabled = true;
                mainForm.txtSmokeWiFiCh.Enabled = true;
            }
        }

        /// <summary>
        /// Rescans on every click and replaces the second meter's SSID list, with the same name
        /// filter.
        /// </summary>
        private void cbSmokeSSID_Click(object sender, EventArgs e)
        {
            wifiNet = new Wifi();
            List<AccessPoint> access_points;
            try
            {
                access_points = wifiNet.GetAccessPoints();
            }
            catch (Exception)
            {
                Misc.MsgBox("Your computer is not connected to WiFi. Please turn WiFi on and try again.");
                return;
            }

            mainForm.cbSmokeSSID.Items.Clear();

            foreach (AccessPoint access_point in access_points)
            {
                ListViewItem listItem = new ListViewItem(access_point.Name);
                listItem.SubItems.Add(access_point.SignalStrength.ToString() + "'''");
                listItem.Tag = access_point;

                if (!access_point.Name.Contains("AUTOGAS") && !access_point.Name.Contains("AUTOSMOKE"))
                    if (access_point.Name == "")
                    {
                        mainForm.cbSmokeSSID.Items.Add("Hidden Network");
                    }
                    else
                    {
                        mainForm.cbSmokeSSID.Items.Add(access_point.Name);
                    }
            }
        }

        /// <summary>
        /// Shows or hides the second meter's port and channel fields with the check box.
        /// </summary>
        private void chkSmokeAdvancedS_CheckedChanged(object sender, EventArgs e)
        {
            if (mainForm.chkSmokeAdvancedS.Tag != null)
                return;
            mainForm.txtSmokeTCPIPPort.Visible = mainForm.chkSmokeAdvancedS.Checked;
            mainForm.label175.Visible = mainForm.chkSmokeAdvancedS.Checked;
            mainForm.txtSmokeWiFiCh.Visible = mainForm.chkSmokeAdvancedS.Checked;
            mainForm.label174.Visible = mainForm.chkSmokeAdvancedS.Checked;
        }

        /// <summary>
        /// Resets the second meter's WiFi to factory defaults. Requires connectionType2 to be COM,
        /// a connected device and a combo unit.
        /// </summary>
        private void btnSmokeResetDefault_Click(object sender, EventArgs e)
        {
            if (settings.connectionType2 != Channels.COM)
            {
                Misc.DisplayInfoMsg("WiFi and TCP/IP settings can only be changed while connected via RS232. Please " +
                    "connect the device via RS232 and retry.");
                return;
            }
            globalMod = mainForm.getGlobalModule();
            if (globalMod == null)
            {

            }
            else
            {
                // Without a combo unit this takes the no-device message path.
                if (globalMod.IsDeviceConnected() && settings.isCombo)
                {
                    GasCode retCode = globalMod.gGasMeter2.ReqResetWiFiSettings(!settings.isGasAnalyser);
                    if (retCode == GasCode.Accepted)
                    {
                        if (Misc.MsgBox("Default wifi configurations will be saved to the device after the WiFi module is restarted.") == MsgBoxResult.Ok)
                        {
                            globalMod.gGasMeter2.ReqRestartGAWiFiModule(!settings.isGasAnalyser);
                            Misc.DisplayInfoMsg("Wifi module is restarting... WiFi configurations has been set to factory defaults.");
                            // If the index changes, this raises
                            // cbSmokeWiFiMode_SelectedIndexChanged before the lines below run.
                            mainForm.cbSmokeWiFiMode.SelectedIndex = 1;
                            if (globalMod != null && globalMod.IsDeviceConnected())
                            {
                                mainForm.cbSmokeSSID.Text = "AUTOSMOKE" + globalMod.gGasMeter2.DeviceSerialNo;
                            }
							mainForm.cbSmokeSSID.Enabled = false;
                            mainForm.gbSmokeTCP.Visible = false;
                            mainForm.label170.Visible = false;
                            mainForm.cbSmokeSecureType.Visible = false;
                            mainForm.label169.Visible = false;
                            mainForm.txtSmokePassword.Visible = false;
                            mainForm.gbSmokeIP.Enabled = false;
                            mainForm.gbSmokeMask.Enabled = false;
                            mainForm.gbSmokeGateway.Enabled = false;
                            mainForm.txtSmokeTCPIPPort.Enabled = false;
                            mainForm.txtSmokeWiFiCh.Enabled = false;
                        }
                        else
                        {
                            Misc.MsgBox("The new settings will take effect whenever the device is restarted.");
                        }
                    }
                    else
                    {
                        Misc.MsgBox("An error occurred while setting wifi settings to factory defaults.");
                    }
                }
                else
                {
                    Misc.DisplayErrorMsg("No device is connected. Please connect to a device first.");
                }
            }
        }

        /// <summary>
        /// Saves the second meter's WiFi form. The octets are checked only while gbSmokeTCP is
        /// visible, which is router mode, and the channel and port come from the fields only when
        /// advanced settings are on.
        /// </summary>
        private void btnSmokeSave_Click(object sender, EventArgs e)
        {
            WiFiConfig cfgWF = new WiFiConfig();
            TCPIPConfig cfgIP = new TCPIPConfig();
            globalMod = mainForm.getGlobalModule();
            
            if (settings.connectionType2 != Channels.COM)
            {
                Misc.DisplayInfoMsg("WiFi and TCP/IP settings can only be changed while connected via RS232. Please " +
                    "connect the device via RS232 and retry.");
                return;
            }
            if (mainForm.cbSmokeSecureType.SelectedIndex == -1)
            {
                Misc.MsgBox("Please select a valid Secure Type to connect with the WiFi network.", MsgBoxStyle.Exclamation);
                mainForm.cbSmokeSecureType.Focus();
                mainForm.cbSmokeSecureType.DroppedDown = true;
                return;
            }
            if (mainForm.cbSmokeSecureType.SelectedIndex != 0)
            {
                if (mainForm.txtSmokePassword.Text == "")
                {
                    Misc.MsgBox("Please enter a password to connect to wifi network.", MsgBoxStyle.Exclamation);
                    mainForm.txtSmokePassword.Focus();
                    return;
                }
            }
            if (mainForm.gbSmokeTCP.Visible)
            {
                if (mainForm.SmokeIP1.Text == "" || mainForm.SmokeIP2.Text == "" || mainForm.SmokeIP3.Text == "" || mainForm.SmokeIP4.Text == "")
                {
                    Misc.MsgBox("Please enter a valid IP address.", MsgBoxStyle.Exclamation);
                    return;
                }
                if (mainForm.SmokeMask1.Text == "" || mainForm.SmokeMask2.Text == "" || mainForm.SmokeMask3.Text == "" || mainForm.SmokeMask4.Text == "")
                {
                    Misc.MsgBox("Please enter a valid mask.", MsgBoxStyle.Exclamation);
                    return;
                }
                if (mainForm.SmokeGW1.Text == "" || mainForm.SmokeGW2.Text == "" || mainForm.SmokeGW3.Text == "" || mainForm.SmokeGW4.Text == "")
                {
                    Misc.MsgBox("Please enter a valid gateway.", MsgBoxStyle.Exclamation);
                    return;
                }
            }

            // Confirmation before setting new config
            if (Misc.MsgBox("New wifi configurations will change how the device will connect to the PC software. Please double-check settings and press OK.", MsgBoxStyle.OkCancel) == MsgBoxResult.Ok)
            {
                // Store wifi configuration to wifi configuration object
                cfgWF.mode = (WiFiModes)((byte)mainForm.cbSmokeWiFiMode.SelectedIndex);
                // Mode and security are cast from the list indices, as in the first meter's save.
                cfgWF.ssid = mainForm.cbSmokeSSID.Text;
                cfgWF.auth = (AuthTypes)((byte)mainForm.cbSmokeSecureType.SelectedIndex);
                cfgWF.wifipassword = mainForm.txtSmokePassword.Text;
                // Without advanced settings the channel keeps the WiFiConfig default.
                if (mainForm.chkSmokeAdvancedS.Checked)
                    cfgWF.wifichannel = Convert.ToInt32(mainForm.txtSmokeWiFiCh.Text);

                cfgIP.ip = mainForm.SmokeIP1.Text
                           + "." + mainForm.SmokeIP2.Text + "." + mainForm.SmokeIP3.Text + "." + mainForm.SmokeIP4.Text;
                cfgIP.ipmask = mainForm.SmokeMask1.Text
                           + "." + mainForm.SmokeMask2.Text + "." + mainForm.SmokeMask3.Text + "." + mainForm.SmokeMask4.Text;
                cfgIP.gw = mainForm.SmokeGW1.Text
                           + "." + mainForm.SmokeGW2.Text + "." + mainForm.SmokeGW3.Text + "." + mainForm.SmokeGW4.Text;
                // Port 3016 unless advanced settings supply one.
                if (mainForm.chkSmokeAdvancedS.Checked)
                    cfgIP.port = mainForm.txtSmokeTCPIPPort.Text;
                else
                    cfgIP.port = "3016";

                if (globalMod != null)
                {
                    if (globalMod.IsDeviceConnected())
                    {
                        // Set flag on whether to change device's default MAC address or not
                        globalMod.gGasMeter2.AssignNewMAC = mainForm.chkSmokeMACAddr.Checked;

                        // The second meter gets the inverted isGasAnalyser flag, as in every call
                        // to gGasMeter2 on this page.
                        if (globalMod.gGasMeter2.ReqGAWiFiSettings(cfgWF, !settings.isGasAnalyser, true) == GasCode.Rejected)
                        {
                            Misc.DisplayInfoMsg("Could not set wifi settings in the device.");
                            return;
                        }
                        if (globalMod.gGasMeter2.ReqGATCPIPSettings(cfgIP, !settings.isGasAnalyser, true) == GasCode.Rejected)
                        {
                            Misc.DisplayInfoMsg("Could not set tcp/ip settings in the device.");
                            return;
                        }

                        if (Misc.MsgBox("New wifi configurations will be saved to the device after WiFi module is restarted.") == MsgBoxResult.Ok)
                        {
                            globalMod.gGasMeter2.ReqRestartGAWiFiModule(!settings.isGasAnalyser);
                            // The expected socket after a restart is always 3016 for this meter.
                            settings.tcpsocket = "3016";
                            Misc.DisplayInfoMsg("Wifi module is restarting... New WiFi configurations has been set " +
                                "in the device successfully.");
                        }
                        else
                        {
                            Misc.MsgBox("The new settings will take effect whenever the device is restarted.");
                        }
                    }
                    else
                    {
                        Misc.DisplayErrorMsg("No device is connected. Please connect to a device first.");
                    }
                }
            }
        }

        /// <summary>
        /// Counterpart of btnWCCancel_Click for the second meter: rereads its settings and refills
        /// the fields, with the same four-part requirement on ip, ipmask and gw.
        /// </summary>
        private void btnSmokeReload_Click(object sender, EventArgs e)
        {
            WiFiConfig cfgWF = new WiFiConfig();
            TCPIPConfig cfgIP = new TCPIPConfig();
            globalMod = mainForm.getGlobalModule();
            LoadingWindow waitingWindow = new LoadingWindow();
            
            if (globalMod != null)
            {
                if (globalMod.IsDeviceConnected())
                {
                    mainForm.tabOptWiFiSettings.Hide();
                    waitingWindow.Show();
                    globalMod.gGasMeter2.ReqGAWiFiSettings(cfgWF, !settings.isGasAnalyser);
                    globalMod.gGasMeter2.ReqGATCPIPSettings(cfgIP, !settings.isGasAnalyser);
                }
            }

            
            if (cfgWF.mode == WiFiModes.ViaAP)
            {
                mainForm.cbSmokeWiFiMode.SelectedIndex = 0;
            }
            else
            {
                mainForm.cbSmokeWiFiMode.SelectedIndex = 1;
                mainForm.cbSmokeSSID.Enabled = false;
            }
            if (cfgWF.mode == WiFiModes.ViaAP)
            {
                mainForm.cbSmokeSSID.Text = cfgWF.ssid;
            }
            else
            {
                if (globalMod != null && globalMod.IsDeviceConnected())
                    mainForm.cbSmokeSSID.Text = "AUTOSMOKE" + globalMod.gGasMeter2.DeviceSerialNo;
            }
            switch (cfgWF.auth)
            {
                case AuthTypes.AuthWEPSHARED:
                    mainForm.cbSmokeSecureType.SelectedIndex = 1;
                    break;
                case AuthTypes.AuthWPA2PSK:
                    mainForm.cbSmokeSecureType.SelectedIndex = 2;
                    break;
                case AuthTypes.AuthWPA2MIXED:
                    mainForm.cbSmokeSecureType.SelectedIndex = 3;
                    break;
                default:
                    mainForm.cbSmokeSecureType.SelectedIndex = 0;
                    break;
            }

            mainForm.tabOptWiFiSettings.Show();
            waitingWindow.Close();

            mainForm.txtSmokePassword.Text = cfgWF.wifipassword;
            mainForm.SmokeIP1.Text = (cfgIP.ip.Split('.'))[0];
            mainForm.SmokeIP2.Text = (cfgIP.ip.Split('.'))[1];
            mainForm.SmokeIP3.Text = (cfgIP.ip.Split('.'))[2];
            mainForm.SmokeIP4.Text = (cfgIP.ip.Split('.'))[3];
            mainForm.SmokeMask1.Text = (cfgIP.ipmask.Split('.'))[0];
            mainForm.SmokeMask2.Text = (cfgIP.ipmask.Split('.'))[1];
            mainForm.SmokeMask3.Text = (cfgIP.ipmask.Split('.'))[2];
            mainForm.SmokeMask4.Text = (cfgIP.ipmask.Split('.'))[3];
            mainForm.SmokeGW1.Text = (cfgIP.gw.Split('.'))[0];
            mainForm.SmokeGW2.Text = (cfgIP.gw.Split('.'))[1];
            mainForm.SmokeGW3.Text = (cfgIP.gw.Split('.'))[2];
            mainForm.SmokeGW4.Text = (cfgIP.gw.Split('.'))[3];
            mainForm.txtSmokeTCPIPPort.Text = cfgIP.port;
            mainForm.txtSmokeWiFiCh.Text = Convert.ToString(cfgWF.wifichannel);
        }

        /// <summary>
        /// Restarts the second meter's WiFi module. The disconnect path depends on connectionType,
        /// while reset and save check connectionType2.
        /// </summary>
        private void btnSmokeRestart_Click(object sender, EventArgs e)
        {
            globalMod = mainForm.getGlobalModule();
            if (globalMod == null)
            {

            }
            else
            {
                if (globalMod.IsDeviceConnected())
                {
                    globalMod.gGasMeter2.ReqRestartGAWiFiModule(!settings.isGasAnalyser);
                    if (settings.connectionType == Channels.WIFI)
                    {
                        Misc.DisplayInfoMsg("Wifi module is restarting. Please wait for few seconds and reconnect.");
                        globalMod.Disconnect();
                        globalMod.gIsOffline = true;
                        mainForm.btnConConnect.Text = "Connect";
                        mainForm.UIShowPage(mainForm.pageConnection);
                    }
                    else
                    {
                        Misc.DisplayInfoMsg("Wifi module is restarting.");
                    }
                }
                else
                {
                    Misc.DisplayErrorMsg("No device is connected. Please connect to a device first.");
                }
            }
        }

        /// <summary>
        /// Same rule as IP1, 1 to 255, except that an out-of-range value is rejected only while
        /// gbSmokeTCP is visible; non-numeric text is rejected in every mode.
        /// </summary>
        private void SmokeIP1_TextChanged(object sender, EventArgs e)
        {
            string input = mainForm.SmokeIP1.Text;
            if (input != "")
            {
                int x;
                try
                {
                    x = int.Parse(input);
                }
                catch
                {
                    MessageBox.Show("Input should be numeric.");
                    mainForm.SmokeIP1.Clear();
                    mainForm.SmokeIP1.Focus();
                    return;
                }
                if (x == 0 || x > 255)
                {
                    if (mainForm.gbSmokeTCP.Visible)
                    {
                        MessageBox.Show("Input value should be between 1 - 255");
                        mainForm.SmokeIP1.Clear();
                        mainForm.SmokeIP1.Focus();
                    }
                }
            }
        }

        /// <summary>
        /// 0 to 255, with the range check applied only while gbSmokeTCP is visible.
        /// </summary>
        private void SmokeIP2_TextChanged(object sender, EventArgs e)
        {
            string input = mainForm.SmokeIP2.Text;
            if (input != "")
            {
                int x;
                try
                {
                    x = int.Parse(input);
                }
                catch
                {
                    MessageBox.Show("Input should be numeric.");
                    mainForm.SmokeIP2.Clear();
                    mainForm.SmokeIP2.Focus();
                    return;
                }
                if (x > 255)
                {
                    if (mainForm.gbSmokeTCP.Visible)
                    {
                        MessageBox.Show("Input value should be between 0 - 255");
                        mainForm.SmokeIP2.Clear();
                        mainForm.SmokeIP2.Focus();
                    }
                }
            }
        }

        /// <summary>
        /// 0 to 255, with the range check applied only while gbSmokeTCP is visible.
        /// </summary>
        private void SmokeIP3_TextChanged(object sender, EventArgs e)
        {
            string input = mainForm.SmokeIP3.Text;
            if (input != "")
            {
                int x;
                try
                {
                    x = int.Parse(input);
                }
                catch
                {
                    MessageBox.Show("Input should be numeric.");
                    mainForm.SmokeIP3.Clear();
                    mainForm.SmokeIP3.Focus();
                    return;
                }
                if (x > 255)
                {
                    if (mainForm.gbSmokeTCP.Visible)
                    {
                        MessageBox.Show("Input value should be between 0 - 255");
                        mainForm.SmokeIP3.Clear();
                        mainForm.SmokeIP3.Focus();
                    }
                }
            }
        }

        /// <summary>
        /// 1 to 255, with the range check applied only while gbSmokeTCP is visible.
        /// </summary>
        private void SmokeIP4_TextChanged(object sender, EventArgs e)
        {
            string input = mainForm.SmokeIP4.Text;
            if (input != "")
            {
                int x;
                try
                {
                    x = int.Parse(input);
                }
                catch
                {
                    MessageBox.Show("Input should be numeric.");
                    mainForm.SmokeIP4.Clear();
                    mainForm.SmokeIP4.Focus();
                    return;
                }
                if (x == 0 || x > 255)
                {
                    if (mainForm.gbSmokeTCP.Visible)
                    {
                        MessageBox.Show("Input value should be between 1 - 255");
                        mainForm.SmokeIP4.Clear();
                        mainForm.SmokeIP4.Focus();
                    }
                }
            }
        }

        /// <summary>
        /// First mask octet, 1 to 255, with the range check applied only while gbSmokeTCP is
        /// visible.
        /// </summary>
        private void SmokeMask1_TextChanged(object sender, EventArgs e)
        {
            string input = mainForm.SmokeMask1.Text;
            if (input != "")
            {
                int x;
                try
                {
                    x = int.Parse(input);
                }
                catch
                {
                    MessageBox.Show("Input should be numeric.");
                    mainForm.SmokeMask1.Clear();
                    mainForm.SmokeMask1.Focus();
                    return;
                }
                if (x == 0 || x > 255)
                {
                    if (mainForm.gbSmokeTCP.Visible)
                    {
                        MessageBox.Show("Input value should be between 1 - 255");
                        mainForm.SmokeMask1.Clear();
                        mainForm.SmokeMask1.Focus();
                    }
                }
            }
        }

        /// <summary>
        /// Second mask octet, 1 to 255, range check only while gbSmokeTCP is visible.
        /// </summary>
        private void SmokeMask2_TextChanged(object sender, EventArgs e)
        {
            string input = mainForm.SmokeMask2.Text;
            if (input != "")
            {
                int x;
                try
                {
                    x = int.Parse(input);
                }
                catch
                {
                    MessageBox.Show("Input should be numeric.");
                    mainForm.SmokeMask2.Clear();
                    mainForm.SmokeMask2.Focus();
                    return;
                }
                if (x == 0 || x > 255)
                {
                    if (mainForm.gbSmokeTCP.Visible)
                    {
                        MessageBox.Show("Input value should be between 1 - 255");
                        mainForm.SmokeMask2.Clear();
                        mainForm.SmokeMask2.Focus();
                    }
                }
            }
        }

        /// <summary>
        /// Third mask octet, 0 to 255, range check only while gbSmokeTCP is visible.
        /// </summary>
        private void SmokeMask3_TextChanged(object sender, EventArgs e)
        {
            string input = mainForm.SmokeMask3.Text;
            if (input != "")
            {
                int x;
                try
                {
                    x = int.Parse(input);
                }
                catch
                {
                    MessageBox.Show("Input should be numeric.");
                    mainForm.SmokeMask3.Clear();
                    mainForm.SmokeMask3.Focus();
                    return;
                }
                if (x > 255)
                {
                    if (mainForm.gbSmokeTCP.Visible)
                    {
                        MessageBox.Show("Input value should be between 0 - 255");
                        mainForm.SmokeMask3.Clear();
                        mainForm.SmokeMask3.Focus();
                    }
                }
            }
        }

        /// <summary>
        /// Fourth mask octet, 0 to 255, range check only while gbSmokeTCP is visible.
        /// </summary>
        private void SmokeMask4_TextChanged(object sender, EventArgs e)
        {
            string input = mainForm.SmokeMask4.Text;
            if (input != "")
            {
                int x;
                try
                {
                    x = int.Parse(input);
                }
                catch
                {
                    MessageBox.Show("Input should be numeric.");
                    mainForm.SmokeMask4.Clear();
                    mainForm.SmokeMask4.Focus();
                    return;
                }
                if (x > 255)
                {
                    if (mainForm.gbSmokeTCP.Visible)
                    {
                        MessageBox.Show("Input value should be between 0 - 255");
                        mainForm.SmokeMask4.Clear();
                        mainForm.SmokeMask4.Focus();
                    }
                }
            }
        }

        /// <summary>
        /// First gateway octet, 1 to 255, range check only while gbSmokeTCP is visible.
        /// </summary>
        private void SmokeGW1_TextChanged(object sender, EventArgs e)
        {
            string input = mainForm.SmokeGW1.Text;
            if (input != "")
            {
                int x;
                try
                {
                    x = int.Parse(input);
                }
                catch
                {
                    MessageBox.Show("Input should be numeric.");
                    mainForm.SmokeGW1.Clear();
                    mainForm.SmokeGW1.Focus();
                    return;
                }
                if (x == 0 || x > 255)
                {
                    if (mainForm.gbSmokeTCP.Visible)
                    {
                        MessageBox.Show("Input value should be between 1 - 255");
                        mainForm.SmokeGW1.Clear();
                        mainForm.SmokeGW1.Focus();
                    }
                }
            }
        }

        /// <summary>
        /// Second gateway octet, 0 to 255, range check only while gbSmokeTCP is visible.
        /// </summary>
        private void SmokeGW2_TextChanged(object sender, EventArgs e)
        {
            string input = mainForm.SmokeGW2.Text;
            if (input != "")
            {
                int x;
                try
                {
                    x = int.Parse(input);
                }
                catch
                {
                    MessageBox.Show("Input should be numeric.");
                    mainForm.SmokeGW2.Clear();
                    mainForm.SmokeGW2.Focus();
                    return;
                }
                if (x > 255)
                {
                    if (mainForm.gbSmokeTCP.Visible)
                    {
                        MessageBox.Show("Input value should be between 0 - 255");
                        mainForm.SmokeGW2.Clear();
                        mainForm.SmokeGW2.Focus();
                    }
                }
            }
        }

        /// <summary>
        /// Third gateway octet, 0 to 255, range check only while gbSmokeTCP is visible.
        /// </summary>
        private void SmokeGW3_TextChanged(object sender, EventArgs e)
        {
            string input = mainForm.SmokeGW3.Text;
            if (input != "")
            {
                int x;
                try
                {
                    x = int.Parse(input);
                }
                catch
                {
                    MessageBox.Show("Input should be numeric.");
                    mainForm.SmokeGW3.Clear();
                    mainForm.SmokeGW3.Focus();
                    return;
                }
                if (x > 255)
                {
                    if (mainForm.gbSmokeTCP.Visible)
                    {
                        MessageBox.Show("Input value should be between 0 - 255");
                        mainForm.SmokeGW3.Clear();
                        mainForm.SmokeGW3.Focus();
                    }
                }
            }
        }

        /// <summary>
        /// Fourth gateway octet, 0 to 255, range check only while gbSmokeTCP is visible.
        /// </summary>
        private void SmokeGW4_TextChanged(object sender, EventArgs e)
        {
            string input = mainForm.SmokeGW4.Text;
            if (input != "")
            {
                int x;
                try
                {
                    x = int.Parse(input);
                }
                catch
                {
                    MessageBox.Show("Input should be numeric.");
                    mainForm.SmokeGW4.Clear();
                    mainForm.SmokeGW4.Focus();
                    return;
                }
                if (x > 255)
                {
                    if (mainForm.gbSmokeTCP.Visible)
                    {
                        MessageBox.Show("Input value should be between 0 - 255");
                        mainForm.SmokeGW4.Clear();
                        mainForm.SmokeGW4.Focus();
                    }
                }
            }
        }

        /// <summary>
        /// The second meter's octet boxes select their whole text on Leave, like the first meter's.
        /// </summary>
        private void SmokeIP1_Leave(object sender, EventArgs e)
        {
            mainForm.SmokeIP1.SelectAll();
        }

        private void SmokeIP2_Leave(object sender, EventArgs e)
        {
            mainForm.SmokeIP2.SelectAll();
        }

        private void SmokeIP3_Leave(object sender, EventArgs e)
        {
            mainForm.SmokeIP3.SelectAll();
        }

        private void SmokeIP4_Leave(object sender, EventArgs e)
        {
            mainForm.SmokeIP4.SelectAll();
        }

        private void SmokeMask1_Leave(object sender, EventArgs e)
        {
            mainForm.SmokeMask1.SelectAll();
        }

        private void SmokeMask2_Leave(object sender, EventArgs e)
        {
            mainForm.SmokeMask2.SelectAll();
        }

        private void SmokeMask3_Leave(object sender, EventArgs e)
        {
            mainForm.SmokeMask3.SelectAll();
        }

        private void SmokeMask4_Leave(object sender, EventArgs e)
        {
            mainForm.SmokeMask4.SelectAll();
        }

        private void SmokeGW1_Leave(object sender, EventArgs e)
        {
            mainForm.SmokeGW1.SelectAll();
        }

        private void SmokeGW2_Leave(object sender, EventArgs e)
        {
            mainForm.SmokeGW2.SelectAll();
        }

        private void SmokeGW3_Leave(object sender, EventArgs e)
        {
            mainForm.SmokeGW3.SelectAll();
        }

        private void SmokeGW4_Leave(object sender, EventArgs e)
        {
            mainForm.SmokeGW4.SelectAll();
        }

        /// <summary>
        /// Reloads the newly selected sub-tab like onPageInit and then calls SaveSettings, so every
        /// sub-tab switch saves the settings and, with a gas or combo meter connected, sends the
        /// station details.
        /// </summary>
        private void tabsOption_SelectedIndexChanged(object sender, EventArgs e)
        {
            CGlobal globalMod;
            WiFiConfig cfgWF1 = new WiFiConfig();
            WiFiConfig cfgWF2 = new WiFiConfig();
            TCPIPConfig cfgIP1 = new TCPIPConfig();
            TCPIPConfig cfgIP2 = new TCPIPConfig();

            globalMod = mainForm.getGlobalModule();
            settings = mainForm.getSettings();
            LoadingWindow waitingWindow = new LoadingWindow();

            if (mainForm.tabsOption.SelectedTab == mainForm.tabOptGeneral)
            {
                mainForm.cbOptGenUnits.Items.Clear();
                mainForm.cbOptGenUnits.Items.Add("Celsius");
                mainForm.cbOptGenUnits.Items.Add("Fahrenheit");
                if (settings.units == UnitType.Celsius)
                    mainForm.cbOptGenUnits.SelectedIndex = 0;
                else
                    mainForm.cbOptGenUnits.SelectedIndex = 1;

                mainForm.cbOptGenUnitOdometer.Items.Clear();
                mainForm.cbOptGenUnitOdometer.Items.Add("Kilometer");
                mainForm.cbOptGenUnitOdometer.Items.Add("Mile");
                mainForm.cbOptGenUnitOdometer.Items.Add("Hour");
                switch (settings.unitOdometer)
                {
                    case OdometerUnit.OdometerUnit_Miles:
                        mainForm.cbOptGenUnitOdometer.SelectedIndex = 1;
                        break;
                    case OdometerUnit.OdometerUnit_EngineHours:
                        mainForm.cbOptGenUnitOdometer.SelectedIndex = 2;
                        break;
                    default:
                        mainForm.cbOptGenUnitOdometer.SelectedIndex = 0;
                        break;
                }

                // Unlike onPageInit, this version leaves the leak-test and O2 buttons' enabled
                // state as it is.
                mainForm.chkOptGenCoAsPPM.Checked = settings.coAsPpm;
                mainForm.txtOptGenTemplateFileTest.Text = settings.templateFile_Test;
            }
            else if (mainForm.tabsOption.SelectedTab == mainForm.tabOptWebCam)
            {
                mainForm.ckOptWebCam.Checked = settings.webcamEnabled;
                LoadWebcams(mainForm.cbOptWebCam, settings.webcamName);
            }
            else if (mainForm.tabsOption.SelectedTab == mainForm.tabOptVTS)
            {
                if (globalMod != null)
                {
                    if (globalMod.IsDeviceConnected())
                    {
                        mainForm.tabOptVTS.Hide();
                        if (settings.isGasAnalyser || settings.isCombo)
                        {
                            if (globalMod.gGasMeter.ReqInfoVehicleTestStation() == GasCode.Accepted)
                            {
                            }
                        }
                    }
                }
                mainForm.txtOptVTSName.Text = settings.testStation.Name;
                mainForm.txtOptVTSAddr.Text = settings.testStation.Address;
                mainForm.txtOptVTSNumber.Text = settings.testStation.Number;
                mainForm.tabOptVTS.Show();
            }
            else if (mainForm.tabsOption.SelectedTab == mainForm.tabOptSmokeMeter)
            {
                if (cbOptSmokUnit != null)
                {
                    cbOptSmokUnit.Tag = "HALT";
                    cbOptSmokUnit.Items.Clear();
                    cbOptSmokUnit.Items.Add("Opacity (%)");
                    cbOptSmokUnit.Items.Add("Absorption (m⁻¹)");
                    if (Config.IsBuildUK())
                        cbOptSmokUnit.Enabled = false;
                    else
                        cbOptSmokUnit.Enabled = true;
                    if (settings.unitSmoke == SmokeUnit.SmokeUnitOpacity)
                        cbOptSmokUnit.SelectedIndex = 0;
                    else
                        cbOptSmokUnit.SelectedIndex = 1;
                    cbOptSmokUnit.Tag = null;
                }

                if (ckOptSmokWeeklyCheck != null)
                {
                    ckOptSmokWeeklyCheck.Tag = "HALT";
                    ckOptSmokWeeklyCheck.Checked = settings.weeklyCheck;
                    ckOptSmokWeeklyCheck.Tag = null;
                }
                if (txtWCFilterOpacity != null)
                {
                    txtWCFilterOpacity.Text = settings.smokeRefFilter.ToString();
                    txtWCFilterOpacity.Enabled = ckOptSmokWeeklyCheck.Checked;
                }
                if (txtWCFilterAbsorption != null)
                {
                    txtWCFilterAbsorption.Text = new Opacity(settings.smokeRefFilter).ToAbsorption(Units.EOPL_215_UNFILTERED).ToString();
                }
            }
            else if (mainForm.tabsOption.SelectedTab == mainForm.tabOptTestParam)
            {
                // Assigned without Tag, so the force-limits handler runs and stores the same
                // value.
                chkOptTestLimitForce.Checked = settings.forceDefaultLimits;
                chkOptTestEnableDieselGasTest.Checked = settings.enableGasTestForDiesel;
                ShowConditions(settings.testConditions);

                if (cbOptTestRespTimeInitIdle != null)
                {
                    cbOptTestRespTimeInitIdle.Tag = "HALT";
                    cbOptTestRespTimeInitIdle.Items.Clear();
                    cbOptTestRespTimeInitIdle.Items.Add("15 sec");
                    cbOptTestRespTimeInitIdle.Items.Add("20 sec");
                    cbOptTestRespTimeInitIdle.Items.Add("25 sec");
                    cbOptTestRespTimeInitIdle.Items.Add("30 sec");
                    cbOptTestRespTimeInitIdle.Items.Add("45 sec");
                    cbOptTestRespTimeInitIdle.Items.Add("60 sec");
                    cbOptTestRespTimeInitIdle.Items.Add("90 sec");
                    cbOptTestRespTimeInitIdle.Items.Add("120 sec");
                    switch (settings.testResponseTimeInitIdle)
                    {
                        case 15: cbOptTestRespTimeInitIdle.SelectedIndex = 0; break;
                        case 20: cbOptTestRespTimeInitIdle.SelectedIndex = 1; break;
                        case 25: cbOptTestRespTimeInitIdle.SelectedIndex = 2; break;
                        case 30: cbOptTestRespTimeInitIdle.SelectedIndex = 3; break;
                        case 45: cbOptTestRespTimeInitIdle.SelectedIndex = 4; break;
                        case 60: cbOptTestRespTimeInitIdle.SelectedIndex = 5; break;
                        case 90: cbOptTestRespTimeInitIdle.SelectedIndex = 6; break;
                        case 120: cbOptTestRespTimeInitIdle.SelectedIndex = 7; break;
                        default: cbOptTestRespTimeInitIdle.SelectedIndex = 0; break;
                    }
                    cbOptTestRespTimeInitIdle.Tag = null;
                }
                if (cbOptTestRespTimeFastIdle != null)
                {
                    cbOptTestRespTimeFastIdle.Tag = "HALT";
                    cbOptTestRespTimeFastIdle.Items.Clear();
                    cbOptTestRespTimeFastIdle.Items.Add("15 sec");
                    cbOptTestRespTimeFastIdle.Items.Add("20 sec");
                    cbOptTestRespTimeFastIdle.Items.Add("25 sec");
                    cbOptTestRespTimeFastIdle.Items.Add("30 sec");
                    cbOptTestRespTimeFastIdle.Items.Add("45 sec");
                    cbOptTestRespTimeFastIdle.Items.Add("60 sec");
                    cbOptTestRespTimeFastIdle.Items.Add("90 sec");
                    cbOptTestRespTimeFastIdle.Items.Add("120 sec");
                    switch (settings.testResponseTimeFastIdle)
                    {
                        case 15: cbOptTestRespTimeFastIdle.SelectedIndex = 0; break;
                        case 20: cbOptTestRespTimeFastIdle.SelectedIndex = 1; break;
                        case 25: cbOptTestRespTimeFastIdle.SelectedIndex = 2; break;
                        case 30: cbOptTestRespTimeFastIdle.SelectedIndex = 3; break;
                        case 45: cbOptTestRespTimeFastIdle.SelectedIndex = 4; break;
                        case 60: cbOptTestRespTimeFastIdle.SelectedIndex = 5; break;
                        case 90: cbOptTestRespTimeFastIdle.SelectedIndex = 6; break;
                        case 120: cbOptTestRespTimeFastIdle.SelectedIndex = 7; break;
                        default: cbOptTestRespTimeFastIdle.SelectedIndex = 0; break;
                    }
                    cbOptTestRespTimeFastIdle.Tag = null;
                }
                if (cbOptTestRespTimeIdle != null)
                {
                    cbOptTestRespTimeIdle.Tag = "HALT";
                    cbOptTestRespTimeIdle.Items.Clear();
                    cbOptTestRespTimeIdle.Items.Add("15 sec");
                    cbOptTestRespTimeIdle.Items.Add("20 sec");
                    cbOptTestRespTimeIdle.Items.Add("25 sec");
                    cbOptTestRespTimeIdle.Items.Add("30 sec");
                    cbOptTestRespTimeIdle.Items.Add("45 sec");
                    cbOptTestRespTimeIdle.Items.Add("60 sec");
                    cbOptTestRespTimeIdle.Items.Add("90 sec");
                    cbOptTestRespTimeIdle.Items.Add("120 sec");
                    switch (settings.testResponseTimeIdle)
                    {
                        case 15: cbOptTestRespTimeIdle.SelectedIndex = 0; break;
                        case 20: cbOptTestRespTimeIdle.SelectedIndex = 1; break;
                        case 25: cbOptTestRespTimeIdle.SelectedIndex = 2; break;
                        case 30: cbOptTestRespTimeIdle.SelectedIndex = 3; break;
                        case 45: cbOptTestRespTimeIdle.SelectedIndex = 4; break;
                        case 60: cbOptTestRespTimeIdle.SelectedIndex = 5; break;
                        case 90: cbOptTestRespTimeIdle.SelectedIndex = 6; break;
                        case 120: cbOptTestRespTimeIdle.SelectedIndex = 7; break;
                        default: cbOptTestRespTimeIdle.SelectedIndex = 0; break;
                    }
                    cbOptTestRespTimeIdle.Tag = null;
                }
                if (cbOptTestPreludeTime != null)
                {
                    cbOptTestPreludeTime.Tag = "HALT";
                    cbOptTestPreludeTime.Items.Clear();
                    cbOptTestPreludeTime.Items.Add("15 sec");
                    cbOptTestPreludeTime.Items.Add("20 sec");
                    cbOptTestPreludeTime.Items.Add("25 sec");
                    cbOptTestPreludeTime.Items.Add("30 sec");
                    cbOptTestPreludeTime.Items.Add("35 sec");
                    cbOptTestPreludeTime.Items.Add("40 sec");
                    cbOptTestPreludeTime.Items.Add("45 sec");
                    cbOptTestPreludeTime.Items.Add("50 sec");
                    switch (settings.testParamPreludeTime)
                    {
                        case 15: cbOptTestPreludeTime.SelectedIndex = 0; break;
                        case 20: cbOptTestPreludeTime.SelectedIndex = 1; break;
                        case 25: cbOptTestPreludeTime.SelectedIndex = 2; break;
                        case 30: cbOptTestPreludeTime.SelectedIndex = 3; break;
                        case 35: cbOptTestPreludeTime.SelectedIndex = 4; break;
                        case 40: cbOptTestPreludeTime.SelectedIndex = 5; break;
                        case 45: cbOptTestPreludeTime.SelectedIndex = 6; break;
                        case 50: cbOptTestPreludeTime.SelectedIndex = 7; break;
                        default: cbOptTestPreludeTime.SelectedIndex = 0; break;
                    }
                    cbOptTestPreludeTime.Tag = null;
                }
                mainForm.chkOptTestSkipInitIdle.Checked = settings.testParamSkipFirstIdleTest;
                mainForm.chkOptTestPerform2ndFastIdle.Checked = settings.testParamPerform2ndFastIdle;
                mainForm.chkOptTestSkipOilTemp.Checked = settings.testParamSkipOilTempCheck;

            }
            else if (mainForm.tabsOption.SelectedTab == mainForm.tabOptVehTypes)
            {
                displayVehicles();

            }
            else if (mainForm.tabsOption.SelectedTab == mainForm.tabOptExaminers)
            {
                displayExaminers();

            }
            else if (mainForm.tabsOption.SelectedTab == mainForm.tabOptReport)
            {
                mainForm.ckOptReportVIN.Checked = settings.reportShowVin;
                mainForm.ckOptReportBody.Checked = settings.reportShowBody;
                mainForm.ckOptReportYoM.Checked = settings.reportShowYearOfManufacture;
                mainForm.ckOptReportEngineCC.Checked = settings.reportShowEngineCc;
                mainForm.ckOptReportLambda.Checked = settings.reportShowLambda;
                mainForm.ckOptReportAfr.Checked = settings.reportShowAfr;
                mainForm.ckOptReportOilTemp.Checked = settings.reportShowOilTemp;

                mainForm.ckOptReportShowGraphs.Checked = settings.reportShowGraphs;
                mainForm.ckOptReportShowGraphLimit.Checked = settings.reportShowLimitOnGraph;
                mainForm.ckOptReportShowVts.Checked = settings.reportShowVts;
                mainForm.ckOptReportShowCylinders.Checked = settings.reportShowCylinders;
            }
            else if (mainForm.tabsOption.SelectedTab == mainForm.tabOptVosaInterface)
            {
                if (chkOptVosaGasEnable != null)
                    chkOptVosaGasEnable.Checked = settings.VosaGasEnabled;
                if (chkOptVosaSmokeEnable != null)
                    chkOptVosaSmokeEnable.Checked = settings.VosaSmokeEnabled;
                if (cbOptVosaGasPort != null)
                    PopulateComPort(cbOptVosaGasPort, settings.VosaGasPort);
                if (cbOptVosaSmokePort != null)
                    PopulateComPort(cbOptVosaSmokePort, settings.VosaSmokePort);
            }
            else if (mainForm.tabsOption.SelectedTab == mainForm.tabOptMTSKeys)
            {
                
            }
            else if (mainForm.tabsOption.SelectedTab == mainForm.tabOptWiFiSettings)
            {
                if (globalMod != null)
                {
                    if (globalMod.IsDeviceConnected())
                    {
                        mainForm.tabOptWiFiSettings.Hide();
                        waitingWindow.Show();
                        globalMod.gGasMeter.ReqGAWiFiSettings(cfgWF1, settings.isGasAnalyser);
                        globalMod.gGasMeter.ReqGATCPIPSettings(cfgIP1, settings.isGasAnalyser);                       

                        mainForm.chkWCAdvancedS.Enabled = true;

                        if (settings.connectionType == Channels.WIFI)
                        {
                            mainForm.cbWCWiFiMode.Enabled = false;
                            mainForm.btnWCResetDefault.Enabled = false;
                            mainForm.btnWCSave.Enabled = false;
                            mainForm.btnWCRestart.Enabled = false;
                            mainForm.chkWCMACAddr.Enabled = false;
                            mainForm.lblstaticMsg.Visible = true;
                        }
                        else
                        {
                            mainForm.cbWCWiFiMode.Enabled = true;
                            mainForm.btnWCResetDefault.Enabled = true;
                            mainForm.btnWCSave.Enabled = true;
                            mainForm.btnWCRestart.Enabled = true;
                            if (mainForm.cbWCWiFiMode.SelectedIndex == 1)
                                mainForm.chkWCMACAddr.Enabled = true;
                            else
                                mainForm.chkWCMACAddr.Enabled = false;
                            mainForm.lblstaticMsg.Visible = false;
                        }
                        mainForm.btnWCCancel.Enabled = true;

                        mainForm.chkWCMACAddr.Checked = globalMod.gGasMeter.AssignNewMAC;

                        if (settings.isCombo)
                        {
                            CGasMeter meter2 = globalMod.gGasMeter2;
                            meter2.ReqGAWiFiSettings(cfgWF2, !settings.isGasAnalyser);
                            meter2.ReqGATCPIPSettings(cfgIP2, !settings.isGasAnalyser);
                            
                            mainForm.chkSmokeAdvancedS.Enabled = true;

                            if (settings.connectionType == Channels.WIFI)
                            {
                                mainForm.cbSmokeWiFiMode.Enabled = false;
                                mainForm.btnSmokeWiFiDefault.Enabled = false;
                                mainForm.btnSmokeWiFiSave.Enabled = false;
                                mainForm.btnSmokeWiFiRestart.Enabled = false;
                                mainForm.chkSmokeMACAddr.Enabled = false;
                                mainForm.lblstaticMsg.Visible = true;
                            }
                            else
                            {
                                mainForm.cbSmokeWiFiMode.Enabled = true;
                                mainForm.btnSmokeWiFiDefault.Enabled = true;
                                mainForm.btnSmokeWiFiSave.Enabled = true;
                                mainForm.btnSmokeWiFiRestart.Enabled = true;
                                if (mainForm.cbSmokeWiFiMode.SelectedIndex == 1)
                                    mainForm.chkSmokeMACAddr.Enabled = true;
                                else
                                    mainForm.chkWCMACAddr.Enabled = false;
                                mainForm.lblstaticMsg.Visible = false;
                            }
                            mainForm.btnSmokeWiFiReload.Enabled = true;
                            mainForm.chkSmokeMACAddr.Checked = meter2.AssignNewMAC;

                            mainForm.btnSmokeWiFiSave.Visible = true;
                            mainForm.btnSmokeWiFiReload.Visible = true;
                            mainForm.btnSmokeWiFiDefault.Visible = true;
                            mainForm.btnSmokeWiFiRestart.Visible = true;
                            mainForm.gbSmokeWiFi.Visible = true;
                            mainForm.gbSmokeTCP.Visible = true;
                            mainForm.gbSmokeIP.Visible = true;
                            mainForm.gbSmokeMask.Visible = true;
                            mainForm.gbSmokeGateway.Visible = true;
                            if (mainForm.cbSmokeWiFiMode.SelectedIndex == 1)
                            {
                                mainForm.cbSmokeSSID.Enabled = false;
                                mainForm.chkSmokeMACAddr.Enabled = true;
                                mainForm.cbSmokeSSID.Items.Clear();
                                if (globalMod != null && globalMod.IsDeviceConnected())
                                {
                                    mainForm.cbSmokeSSID.Text = "AUTOSMOKE" + globalMod.gGasMeter2.DeviceSerialNo;
                                }
                                mainForm.gbSmokeTCP.Visible = false;
                                mainForm.label170.Visible = false;
                                mainForm.cbSmokeSecureType.Visible = false;
                                mainForm.label169.Visible = false;
                                mainForm.txtSmokePassword.Visible = false;
                                
                                mainForm.cbSmokeSecureType.Enabled = false;
                                mainForm.txtSmokePassword.Enabled = false;
                                mainForm.gbSmokeIP.Enabled = false;
                                mainForm.gbSmokeMask.Enabled = false;
                                mainForm.gbSmokeGateway.Enabled = false;
                                mainForm.txtSmokeTCPIPPort.Enabled = false;
                                mainForm.txtSmokeWiFiCh.Enabled = false;

                                mainForm.txtSmokePassword.Text = "<SMOKE_WIFI_PASSWORD>";
                                mainForm.cbSmokeSecureType.SelectedIndex = 2;
                                mainForm.SmokeIP1.Text = "10";
                                mainForm.SmokeIP2.Text = "10";
                                mainForm.SmokeIP3.Text = "10";
                                mainForm.SmokeIP4.Text = "10";
                                mainForm.SmokeMask1.Text = "255";
                                mainForm.SmokeMask2.Text = "255";
                                mainForm.SmokeMask3.Text = "255";
                                mainForm.SmokeMask4.Text = "0";
                                mainForm.SmokeGW1.Text = "10";
                                mainForm.SmokeGW2.Text = "10";
                                mainForm.SmokeGW3.Text = "10";
                                mainForm.SmokeGW4.Text = "10";
                                mainForm.txtSmokeTCPIPPort.Text ="3016";
                            }
                            else
                            {
                                mainForm.chkSmokeMACAddr.Enabled = false;
                                mainForm.gbSmokeTCP.Visible = true;
                                mainForm.label170.Visible = true;
                                mainForm.cbSmokeSecureType.Visible = true;
                                mainForm.label169.Visible = true;
                                mainForm.txtSmokePassword.Visible = true;

                                mainForm.cbSmokeSSID.Enabled = true;
                                if (settings.wifimode == WiFiModes.ViaAP)
                                    mainForm.cbSmokeSSID.Text = settings.ssidgas;
                                else
                                    mainForm.cbSmokeSSID.Text = "";
                                mainForm.cbSmokeSecureType.Enabled = true;
                                mainForm.cbSmokeSecureType.SelectedIndex = -1;
                                mainForm.txtSmokePassword.Enabled = true;
                                mainForm.txtSmokePassword.Text = "";
                                mainForm.gbSmokeIP.Enabled = true;
                                mainForm.gbSmokeMask.Enabled = true;
                                mainForm.gbSmokeGateway.Enabled = true;
                                mainForm.txtSmokeTCPIPPort.Enabled = true;
                                mainForm.txtSmokeWiFiCh.Enabled = true;
                            }

                            // Here the second meter's mode list is rebuilt and set inside the
                            // combo branch, after the fields above were arranged from its previous
                            // index.
                            mainForm.chkSmokeAdvancedS.Checked = false;
                            mainForm.cbSmokeWiFiMode.Items.Clear();
                            mainForm.cbSmokeWiFiMode.Items.Add("Connected via router");
                            mainForm.cbSmokeWiFiMode.Items.Add("Connected directly");
                            if (cfgWF2.mode == WiFiModes.ViaAP)
                            {
                                mainForm.cbSmokeWiFiMode.SelectedIndex = 0;
                                mainForm.cbSmokeSSID.Text = cfgWF2.ssid;
                            }
                            else
                            {
                                mainForm.cbSmokeWiFiMode.SelectedIndex = 1;
                                mainForm.cbSmokeSSID.Enabled = false;
                                if (globalMod != null && globalMod.IsDeviceConnected())
                                {
                                    mainForm.cbSmokeSSID.Text = "AUTOSMOKE" + globalMod.gGasMeter2.DeviceSerialNo;
                                }
                            }
                        }
                        else
                        {
                            mainForm.btnSmokeWiFiSave.Visible = false;
                            mainForm.btnSmokeWiFiReload.Visible = false;
                            mainForm.btnSmokeWiFiDefault.Visible = false;
                            mainForm.btnSmokeWiFiRestart.Visible = false;
                            mainForm.gbSmokeWiFi.Visible = false;
                            mainForm.gbSmokeTCP.Visible = false;
                            mainForm.gbSmokeIP.Visible = false;
                            mainForm.gbSmokeMask.Visible = false;
                            mainForm.gbSmokeGateway.Visible = false;
                        }
                        mainForm.tabOptWiFiSettings.Show();
                        waitingWindow.Close();
                    }
                    else
                    {
                        // Without a device, the editing controls of both meters are disabled.
                        mainForm.chkWCAdvancedS.Enabled = false;
                        mainForm.cbWCWiFiMode.Enabled = false;
                        mainForm.btnWCResetDefault.Enabled = false;
                        mainForm.btnWCSave.Enabled = false;
                        mainForm.btnWCCancel.Enabled = false;
                        mainForm.btnWCRestart.Enabled = false;
                        mainForm.chkWCMACAddr.Enabled = false;
                        mainForm.lblstaticMsg.Visible = false;
                        
                        mainForm.chkSmokeAdvancedS.Enabled = false;
                        mainForm.cbSmokeWiFiMode.Enabled = false;
                        mainForm.btnSmokeWiFiDefault.Enabled = false;
                        mainForm.btnSmokeWiFiSave.Enabled = false;
                        mainForm.btnSmokeWiFiReload.Enabled = false;
                        mainForm.btnSmokeWiFiRestart.Enabled = false;
                        mainForm.chkSmokeMACAddr.Enabled = false;
                    }
                }
                // The first meter's mode list is rebuilt on every switch to this sub-tab, whether
                // or not a device is connected.
                mainForm.chkWCAdvancedS.Checked = false;
                mainForm.cbWCWiFiMode.Items.Clear();
                mainForm.cbWCWiFiMode.Items.Add("Connected via router");
                mainForm.cbWCWiFiMode.Items.Add("Connected directly");
                if (cfgWF1.mode == WiFiModes.ViaAP)
                {
                    mainForm.cbWCWiFiMode.SelectedIndex = 0;
                    mainForm.cbWCSSID.Text = cfgWF1.ssid;
                }
                else
                {
                    mainForm.cbWCWiFiMode.SelectedIndex = 1;
                    mainForm.cbWCSSID.Enabled = false;
                    if (globalMod != null && globalMod.IsDeviceConnected())
                    {
                        mainForm.cbWCSSID.Text = (settings.isGasAnalyser ? "AUTOGAS" : "AUTOSMOKE") + globalMod.gGasMeter.DeviceSerialNo;
                    }
                }
                switch (cfgWF1.auth)
                {
                    case AuthTypes.AuthWEPSHARED:
                        mainForm.cbWCSecureType.SelectedIndex = 1;
                        break;
                    case AuthTypes.AuthWPA2PSK:
                        mainForm.cbWCSecureType.SelectedIndex = 2;
                        break;
                    case AuthTypes.AuthWPA2MIXED:
                        mainForm.cbWCSecureType.SelectedIndex = 3;
                        break;
                    default:
                        mainForm.cbWCSecureType.SelectedIndex = 0;
                        break;
                }

                mainForm.txtWCPassword.Text = cfgWF1.wifipassword;

                switch (cfgWF2.auth)
                {
                    case AuthTypes.AuthWEPSHARED:
                        mainForm.cbSmokeSecureType.SelectedIndex = 1;
                        break;
                    case AuthTypes.AuthWPA2PSK:
                        mainForm.cbSmokeSecureType.SelectedIndex = 2;
                        break;
                    case AuthTypes.AuthWPA2MIXED:
                        mainForm.cbSmokeSecureType.SelectedIndex = 3;
                        break;
                    default:
                        mainForm.cbSmokeSecureType.SelectedIndex = 0;
                        break;
                }
                mainForm.txtSmokePassword.Text = cfgWF2.wifipassword;

                if (cfgIP1.ip != "")
                {
                    mainForm.IP1.Text = (cfgIP1.ip.Split('.'))[0];
                    mainForm.IP2.Text = (cfgIP1.ip.Split('.'))[1];
                    mainForm.IP3.Text = (cfgIP1.ip.Split('.'))[2];
                    mainForm.IP4.Text = (cfgIP1.ip.Split('.'))[3];

                    mainForm.Mask1.Text = (cfgIP1.ipmask.Split('.'))[0];
                    mainForm.Mask2.Text = (cfgIP1.ipmask.Split('.'))[1];
                    mainForm.Mask3.Text = (cfgIP1.ipmask.Split('.'))[2];
                    mainForm.Mask4.Text = (cfgIP1.ipmask.Split('.'))[3];

                    mainForm.GW1.Text = (cfgIP1.gw.Split('.'))[0];
                    mainForm.GW2.Text = (cfgIP1.gw.Split('.'))[1];
                    mainForm.GW3.Text = (cfgIP1.gw.Split('.'))[2];
                    mainForm.GW4.Text = (cfgIP1.gw.Split('.'))[3];
                }

                if (cfgIP2.ip != "")
                {
                    mainForm.SmokeIP1.Text = (cfgIP2.ip.Split('.'))[0];
                    mainForm.SmokeIP2.Text = (cfgIP2.ip.Split('.'))[1];
                    mainForm.SmokeIP3.Text = (cfgIP2.ip.Split('.'))[2];
                    mainForm.SmokeIP4.Text = (cfgIP2.ip.Split('.'))[3];

                    mainForm.SmokeMask1.Text = (cfgIP2.ipmask.Split('.'))[0];
                    mainForm.SmokeMask2.Text = (cfgIP2.ipmask.Split('.'))[1];
                    mainForm.SmokeMask3.Text = (cfgIP2.ipmask.Split('.'))[2];
                    mainForm.SmokeMask4.Text = (cfgIP2.ipmask.Split('.'))[3];

                    mainForm.SmokeGW1.Text = (cfgIP2.gw.Split('.'))[0];
                    mainForm.SmokeGW2.Text = (cfgIP2.gw.Split('.'))[1];
                    mainForm.SmokeGW3.Text = (cfgIP2.gw.Split('.'))[2];
                    mainForm.SmokeGW4.Text = (cfgIP2.gw.Split('.'))[3];
                }

                // The port is shown but not copied into settings.tcpsocket here.
                mainForm.txtWCTCPIPPort.Text = cfgIP1.port;
                mainForm.txtWCWiFiCh.Text = Convert.ToString(cfgWF1.wifichannel);
                mainForm.txtWCTCPIPPort.Visible = false;
                mainForm.label139.Visible = false;
                mainForm.txtWCWiFiCh.Visible = false;
                mainForm.label145.Visible = false;
            }
            // Runs after every sub-tab switch, whichever sub-tab was chosen.
            SaveSettings();
        }
    }
}
