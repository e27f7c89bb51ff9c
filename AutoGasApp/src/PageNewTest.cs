/*
 * Runs the step-by-step wizard that sets up a new emissions test: test type, new or repeat, local
 * or remote vehicle data, vehicle type, fuel, engine type, RPM source and finally vehicle details.
 * Each button handler records one choice in testInfo and moves to the next tab through ShowTab,
 * which pushes the tab being left onto tabsHistory so the sidebar Back button can walk back. When
 * the Begin button passes validation, updateTestObject fills the shared global test object from
 * testInfo, the connected meter, settings and database limits, stores it in settings, and
 * launchTestProcedure opens the test procedure page. UK and AU build flags change which buttons
 * appear, how the procedure is chosen and whether smoke-test data is fetched from a remote server.
 * tabsHistory is created only in onPageInit and onPageShow, so ShowTab relies on one of them
 * having run first.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using System.Drawing;
using System.IO;
using AutoGasLib;
using EmissionsDb;
using GasLibVb;
using WebCamera;
using DrawingPoint = System.Drawing.Point;
using Config = AutoGasLib.Config;
using Microsoft.VisualBasic;
using System.Threading;
using Newtonsoft.Json;
using SimpleWifi;
using System.Security.Cryptography.X509Certificates;
using PemUtils;
using InTheHand.Net.Bluetooth;
using MQTTnet;
using System.Text.RegularExpressions;
using System.Timers;

namespace AutoGasApp
{
    /// <summary>
    /// Owns no controls of its own: every control field points at a control on the main form, and
    /// this class only wires their events and drives the new-test tab control.
    /// </summary>
    public class PageNewTest : MainPage
    {
        private TabPage tabPage;
        private frmMainNew mainForm;
        private string title;
        private CGlobal globalMod;
        private TestInfo testInfo;
        private TabControl tabs;
        private ComboBox cbNtVtExaminer;
        private Button btnNtVtCar;
        private Button btnNtVtTruck;
        private Button btnNtTtGasTest;
        private Button btnNtTtSmokeTest;
        private Button btnNtTtCombo;
        private Button btnNtFtCNG;
        private Button btnNtFtLPG;
        private Button btnNtFtDiesel;
        private Button btnNtFtPetrol;
        private Panel panNtVehType;
        private Panel panNtFuelType;
        private Panel panNtTestType;
        private Button btnVhDetailsClear;
        private TextBox txtNtVdCustomer;
        private TextBox txtNtVdVin;
        private TextBox txtNtVdRego;
        private PictureBox pbNtVdWebcam;
        private ComboBox cbNtVdYear;
        private ComboBox cbNtVdMonth;
        private ComboBox cbNtVdColor;
        private ComboBox cbNtVdBody;
        private ComboBox cbNtVdSeries;
        private ComboBox cbNtVdModel;
        private ComboBox cbNtVdMake;
        private TextBox txtNtVdEngineL;
        private TextBox txtNtVdOdo;
        private ComboBox cbNtVdOdoType;
        private ComboBox cbNtVdCylinders;
        private Button btnNtVdBegin;
        private CheckBox cbMfgPlate;
        private ComboBox cbPrintOutMsg;
        private TextBox txtMfgPlateValue;
        private Panel panNtRpmType;
        private Button btnNtRtAccel;
        private Button btnNtRtBatt;
        private Button btnNtRtInductive;
        private Button btnNtRtObd;
        private Panel panNtEngType;
        private Button btnNtEtTurbo;
        private Button btnNtEtNonturbo;
        private Button btnNtRtManual;
        private Panel panNtNewRepeat;
        private Panel panNtLocalOrMTS;
        private Button btnNtNrStartNew;
        private Button btnNtNrRepeat;
        private Button btnNtLmLocal;
        private Button btnNtLmMTS;
        private LinkLabel lnkNtVdShowLimits;
        /// <summary>
        /// Make, model and series from a remote vehicle lookup, in that order. An empty first entry
        /// means the vehicle details come from the local combo boxes; predetermineMotProcedure and
        /// btnNtVdBegin_Click both test the length of entry 0 to tell the two cases apart.
        /// </summary>
        private List<string> mtsVehicle = new List<string> { string.Empty, string.Empty, string.Empty };
        private WebcamDevice webcam;
        private bool allowPageExit;
        private MeterType testDevice;
        private System.Threading.Thread loginThread = null;
        private bool isCancelled;
        private bool isConnecting = false;
        private bool isConnected = false;
        private bool openConnectionPage;
        /// <summary>
        /// One-second timer used only as a debounce for the remote-lookup button. btnNtLmMTS_Click
        /// starts it with AutoReset off, so it disables itself after one second, and clicks that
        /// arrive while it is still enabled return at once.
        /// </summary>
        private System.Timers.Timer subscribeTimer = new System.Timers.Timer(1000);
        /// <summary>
        /// Set by LoadVehicleSeriesList to the last series of the chosen model, or null when the
        /// make or model is not found or the model has no series; the series handler shows the
        /// limits link only when it is non-null.
        /// </summary>
        private VehicleSeries activeSeries;
        /// <summary>
        /// Set to the new-test page whenever the user is sent to the connection page from here, and
        /// cleared when a gas or smoke test type is chosen.
        /// </summary>
        private TabPage intendedPageAfterConnection;
        private bool connectToGas;
        /// <summary>
        /// Tabs visited before the current one, most recent last; ShowTab pushes and onButtonPrev
        /// pops.
        /// </summary>
        private List<TabPage> tabsHistory;
        private CustomMsgBox customMsgBox = new CustomMsgBox();

        /// <summary>
        /// With a null main form, nothing is bound or wired, and the page-lifecycle methods that
        /// check mainForm return early.
        /// </summary>
        public PageNewTest(string title, frmMainNew main, TabPage tabPage)
        {
            this.title = title;
            this.tabPage = tabPage;
            this.mainForm = main;

            // Initialise
            this.testInfo = new TestInfo();

            // Starts true so the page can close without a prompt before it is first shown;
            // onPageShow sets it false, and launchTestProcedure sets it back to true.
            this.allowPageExit = true;

            if (main != null)
            {
                globalMod = main.getGlobalModule();
                webcam = null;

                tabs = main.tabsNewTest;

                // Client page
                cbNtVtExaminer = main.cbNtVtExaminer;
                btnNtVtCar = main.btnNtVtCar;
                btnNtVtTruck = main.btnNtVtTruck;
                btnNtTtGasTest = main.btnNtTtGasTest;
                btnNtTtSmokeTest = main.btnNtTtSmokeTest;
                btnNtTtCombo = main.btnNtTtCombo;
                btnNtFtCNG = main.btnNtFtCNG;
                btnNtFtLPG = main.btnNtFtLPG;
                btnNtFtDiesel = main.btnNtFtDiesel;
                btnNtFtPetrol = main.btnNtFtPetrol;
                panNtVehType = main.panNtVehType;
                panNtFuelType = main.panNtFuelType;
                panNtTestType = main.panNtTestType;
                panNtRpmType = main.panNtRpmType;
                panNtEngType = main.panNtEngType;
                btnNtRtAccel = main.btnNtRtAccel;
                btnNtRtBatt = main.btnNtRtBatt;
                btnNtRtInductive = main.btnNtRtInductive;
                btnNtRtObd = main.btnNtRtObd;
                btnNtEtTurbo = main.btnNtEtTurbo;
                btnNtEtNonturbo = main.btnNtEtNonturbo;
                btnNtRtManual = main.btnNtRtManual;
                btnVhDetailsClear = main.btnVhDetailsClear;
                txtNtVdCustomer = main.txtNtVdCustomer;
                txtNtVdVin = main.txtNtVdVin;
                txtNtVdRego = main.txtNtVdRego;
                pbNtVdWebcam = main.pbNtVdWebcam;
                cbNtVdYear = main.cbNtVdYear;
                cbNtVdMonth = main.cbNtVdMonth;
                cbNtVdColor = main.cbNtVdColor;
                cbNtVdBody = main.cbNtVdBody;
                cbNtVdSeries = main.cbNtVdSeries;
                cbNtVdModel = main.cbNtVdModel;
                cbNtVdMake = main.cbNtVdMake;
                txtNtVdEngineL = main.txtNtVdEngineL;
                txtNtVdOdo = main.txtNtVdOdo;
                cbNtVdOdoType = main.cbNtVdOdoType;
                cbNtVdCylinders = main.cbNtVdCylinders;
                btnNtVdBegin = main.btnNtVdBegin;
                lnkNtVdShowLimits = main.lnkNtVdShowLimits;
                cbMfgPlate = main.cbMfgPlate;
                txtMfgPlateValue = main.txtMfgPlateValue;
                // The plate value box stays disabled until the manufacturer's plate checkbox is
                // ticked (see cbMfgPlate_CheckChanged).
                txtMfgPlateValue.Enabled = false;
                cbPrintOutMsg = main.cbPrintOutMsg;

                panNtNewRepeat = main.panNtNewRepeat;
                panNtLocalOrMTS = main.panNtLocalOrMTS;
                btnNtNrStartNew = main.btnNtNrStartNew;
                btnNtNrRepeat = main.btnNtNrRepeat;
                btnNtLmLocal = main.btnNtLmLocal;
                btnNtLmMTS = main.btnNtLmMTS;

                btnNtVtCar.Click += new EventHandler(btnNtVtCar_Click);
                btnNtVtTruck.Click += new EventHandler(btnNtVtTruck_Click);
                btnNtTtGasTest.Click += new EventHandler(btnNtTtGasTest_Click);
                btnNtTtSmokeTest.Click += new EventHandler(btnNtTtSmokeTest_Click);
                btnNtTtCombo.Click += new EventHandler(btnNtTtCombo_Click);
                btnNtFtCNG.Click += new EventHandler(btnNtFtCNG_Click);
                btnNtFtLPG.Click += new EventHandler(btnNtFtLPG_Click);
                btnNtFtDiesel.Click += new EventHandler(btnNtFtDiesel_Click);
                btnNtFtPetrol.Click += new EventHandler(btnNtFtPetrol_Click);
                btnNtRtAccel.Click += new EventHandler(btnNtRtAccel_Click);
                btnNtRtBatt.Click += new EventHandler(btnNtRtBatt_Click);
                btnNtRtInductive.Click += new EventHandler(btnNtRtInductive_Click);
                btnNtRtObd.Click += new EventHandler(btnNtRtObd_Click);
                btnNtEtTurbo.Click += new EventHandler(btnNtEtTurbo_Click);
                btnNtEtNonturbo.Click += new EventHandler(btnNtEtNonturbo_Click);
                btnNtRtManual.Click += new EventHandler(btnNtRtManual_Click);
                btnVhDetailsClear.Click += new EventHandler(btnVhDetailsClear_Click);
                btnNtVdBegin.Click += new EventHandler(btnNtVdBegin_Click);
                lnkNtVdShowLimits.Click += new EventHandler(lnkNtVdShowLimits_Click);
                cbMfgPlate.CheckedChanged += new EventHandler(cbMfgPlate_CheckChanged);
                btnNtNrStartNew.Click += new EventHandler(btnNtNrStartNew_Click);
                btnNtNrRepeat.Click += new EventHandler(btnNtNrRepeat_Click);
                btnNtLmLocal.Click += new EventHandler(btnNtLmLocal_Click);
                btnNtLmMTS.Click += new EventHandler(btnNtLmMTS_Click);
                cbNtVdYear.SelectedIndexChanged += new EventHandler(cbNtVdYear_SelectedIndexChanged);
                cbNtVdMonth.SelectedIndexChanged += new EventHandler(cbNtVdMonth_SelectedIndexChanged);
                cbNtVdMake.SelectedIndexChanged += new EventHandler(cbNtVdMake_SelectedIndexChanged);
                cbNtVdModel.SelectedIndexChanged += new EventHandler(cbNtVdModel_SelectedIndexChanged);
                cbNtVdSeries.SelectedIndexChanged += new EventHandler(cbNtVdSeries_SelectedIndexChanged);

                {
                    // In the UK build, the combo test and diesel buttons are hidden. Diesel is set
                    // automatically for UK smoke tests in the vehicle-type handlers. Other builds
                    // hide the manufacturer's plate and printout-message fields, which are only
                    // used for UK smoke tests.
                    if (AutoGasLib.Config.IsBuildUK())
                    {
                        btnNtTtCombo.Visible = false;
                        btnNtFtDiesel.Visible = false;
                    }
                    else
                    {
                        cbMfgPlate.Visible = false;
                        main.labelMfgPlate.Visible = false;
                        txtMfgPlateValue.Visible = false;
                        main.labelMfgPlateValue.Visible = false;
                        cbPrintOutMsg.Visible = false;
                        main.labelPrintOutMsg.Visible = false;
                    }
                }
            }
        }

        /// <summary>
        /// Moves to the local-or-remote choice and shows the sidebar Back button, since this is the
        /// first step that adds to tabsHistory in a new test.
        /// </summary>
        private void btnNtNrStartNew_Click(System.Object sender, System.EventArgs e)
        {
            ShowTab(mainForm.tabNtLocalOrMTS);
            SetButtonPrev(true);
        }

        private void btnNtNrRepeat_Click(System.Object sender, System.EventArgs e)
        {
            repeatLastTest();
        }

        /// <summary>
        /// Undoes any narrowing left by a remote lookup. It shows every vehicle and fuel button
        /// that ContinueWithMTSData may have hidden, unlocks make, model and series, and clears
        /// mtsVehicle, so the later steps read make, model and series from the combo boxes.
        /// </summary>
        private void btnNtLmLocal_Click(System.Object sender, System.EventArgs e)
        {
            btnNtVtCar.Visible = true;
            btnNtVtTruck.Visible = true;
            btnNtFtPetrol.Visible = true;
            btnNtFtLPG.Visible = true;
            btnNtFtCNG.Visible = true;

            cbNtVdMake.Enabled = true;
            cbNtVdModel.Enabled = true;
            cbNtVdSeries.Enabled = true;

            mtsVehicle[0] = string.Empty;
            mtsVehicle[1] = string.Empty;
            mtsVehicle[2] = string.Empty;

            ShowTab(mainForm.tabNtVehicleType);
        }

        /// <summary>
        /// Checks connectivity, reads the certificate properties file, loads the client certificate
        /// and RSA key from the certs folder, and hands them to the vehicle lookup form. Each
        /// failure shows a message and returns before any form is created.
        /// </summary>
        private void btnNtLmMTS_Click(System.Object sender, System.EventArgs e)
        {
            // Debounce: a second click within one second of the first is ignored.
            if (subscribeTimer.Enabled) { return; }
            subscribeTimer.AutoReset = false;
            subscribeTimer.Start();

            var hasConnectivity = false;
            try
            {
                // Pings a public host with a three-second timeout. A failed reply or any exception
                // from the ping leaves hasConnectivity false and stops here.
                var myPing = new System.Net.NetworkInformation.Ping();
                var reply = myPing.Send("google.com", 3000);
                if (reply.Status == System.Net.NetworkInformation.IPStatus.Success)
                    hasConnectivity = true;
            }
            catch { }
            if (!hasConnectivity)
            {
                MessageBox.Show("There's no internet connection. Please connect your PC to internet.");
                return;
            }

            var result = new List<String>();

            // Only the first *.properties file returned by the directory listing is read. Empty
            // lines are skipped, so blank lines in the file do not count toward the seven entries
            // checked below.
            if (Directory.Exists(Misc.ApplicationRootPath() + "certs"))
            {
                var propertiesFiles = Directory.GetFiles(Misc.ApplicationRootPath() + "certs", "*.properties", SearchOption.TopDirectoryOnly);
                if (propertiesFiles.Length > 0)
                {
                    var rawText = new System.IO.StreamReader(propertiesFiles[0]);
                    var line = string.Empty;
                    while (!rawText.EndOfStream)
                    {
                        line = rawText.ReadLine();
                        if (line.Length > 0)
                            result.Add(line);
                    }
                    rawText.Close();
                }
                else
                {
                    System.Windows.Forms.MessageBox.Show("Error: Could not open certificate properties file", "Certificate Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return;
                }
            }
            else
            {
                System.Windows.Forms.MessageBox.Show("Error: Could not open certificate directory: " + Misc.ApplicationRootPath() + "certs", "Certificate Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
                return;
            }

            System.Security.Cryptography.X509Certificates.X509Certificate2 certificate = null;

            // The file must have exactly seven non-empty lines. Each keeps only the text after its
            // first '=', so "key=abc" becomes "abc". A line with no '=' gives IndexOf -1, so
            // Substring(0) keeps the whole line.
            if (result.Count == 7)
            {
                result[0] = result[0].Substring(result[0].IndexOf("=") + 1);   // MelveZo Server URL
                result[1] = result[1].Substring(result[1].IndexOf("=") + 1);   // look-up domain ID
                result[2] = result[2].Substring(result[2].IndexOf("=") + 1);   // RSA public root certificate
                result[3] = result[3].Substring(result[3].IndexOf("=") + 1);   // RSA private key
                result[4] = result[4].Substring(result[4].IndexOf("=") + 1);   // Test device ID
                result[5] = result[5].Substring(result[5].IndexOf("=") + 1);   // App ID
                result[6] = result[6].Substring(result[6].IndexOf("=") + 1);   // Username

                // Read user certificate
                byte[] certBuffer = new byte[1];
                string base64encoded = string.Empty;

                if (System.IO.File.Exists(Misc.ApplicationRootPath() + "certs\\" + result[2]))
                {
                    using (StreamReader certStreamReader = new StreamReader(Misc.ApplicationRootPath() + "certs\\" + result[2]))
                    {
                        var readLine = string.Empty;
                        while (!certStreamReader.EndOfStream)
                        {
                            readLine = certStreamReader.ReadLine();
                            // Drops the PEM armour lines, which contain "-----", and joins the
                            // remaining lines into one base64 string, which is then decoded into
                            // the DER certificate bytes.
                            if (!readLine.Contains("-----")) { base64encoded += readLine; }
                        }
                        if (base64encoded.Length > 0)
                        {
                            certBuffer = Convert.FromBase64String(base64encoded);
                        }
                    }
                }

                if (System.IO.File.Exists(Misc.ApplicationRootPath() + "certs\\" + result[3]))
                {
                    using (StreamReader privateKeyFile = new StreamReader(Misc.ApplicationRootPath() + "certs\\" + result[3]))
                    {
                        // The key file is read as a PEM RSA key and bound to the certificate in a
                        // PKCS#12 (frmMTS.CertificateWithKey). Both files are looked up in the certs folder
                        // by the names in entries 2 and 3. If the key file is absent, the method
                        // ends without opening the form.
                        var pemReader = new PemUtils.PemReader(privateKeyFile.BaseStream, false);
                        var rosaParams = pemReader.ReadRsaKey();
                        var rsa = System.Security.Cryptography.RSA.Create();
                        rsa.ImportParameters(rosaParams);
                        certificate = frmMTS.CertificateWithKey(certBuffer, rsa);
                        // The lookup form receives all seven property values, the certificate with
                        // its key, the emissions database and this page.
                        var x = new frmMTSVehicle(result, certificate, mainForm.getEmissionDb(), this);
                    }
                }
            }
            else
            {
                System.Windows.Forms.MessageBox.Show("Error: Certificate properties file was in an invalid format", "Certificate Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
                return;
            }
        }

        /// <summary>
        /// Receives the vehicle data from the remote lookup. Entry 0 is the registration, 2 a
        /// category code, 3 the fuel, and 4 to 6 the make, model and series, which are read only
        /// when a test condition is supplied. Any exception, such as a list shorter than an index
        /// used here, is written to the console and leaves the current tab unchanged.
        /// </summary>
        public void ContinueWithMTSData(List<string> vehicleData, EmissionsDb.TestCondition condition)
        {
            try
            {
                txtNtVdRego.Text = vehicleData[0];     // rego

                // Category "4" leaves only the car button visible, and "7" only the truck button.
                // Any other code shows both, so the user must choose.
                switch (vehicleData[2])    // cat
                {
                    case "4":   // car
                        btnNtVtCar.Visible = true;
                        btnNtVtTruck.Visible = false;
                        break;
                    case "7":   // lc
                        btnNtVtCar.Visible = false;
                        btnNtVtTruck.Visible = true;
                        break;
                    default:
                        btnNtVtCar.Visible = true;
                        btnNtVtTruck.Visible = true;
                        break;
                }

                // The fuel is compared in lower case, so "LPG" and "lpg" both show only the LPG
                // button. An unknown value shows all three. The diesel button is not changed here.
                switch (vehicleData[3].ToLower())     // fuel
                {
                    case "petrol":
                        btnNtFtPetrol.Visible = true;
                        btnNtFtLPG.Visible = false;
                        btnNtFtCNG.Visible = false;
                        break;
                    case "lpg":
                        btnNtFtPetrol.Visible = false;
                        btnNtFtLPG.Visible = true;
                        btnNtFtCNG.Visible = false;
                        break;
                    case "cng":
                        btnNtFtPetrol.Visible = false;
                        btnNtFtLPG.Visible = false;
                        btnNtFtCNG.Visible = true;
                        break;
                    default:
                        btnNtFtPetrol.Visible = true;
                        btnNtFtLPG.Visible = true;
                        btnNtFtCNG.Visible = true;
                        break;
                }

                // With a condition, the remote make, model and series are kept in mtsVehicle and
                // preselected in the lists. predetermineMotProcedure then locks those three boxes.
                // Without a condition, the lists are cleared and the details are treated as local.
                if (condition != null)
                {
                    mtsVehicle[0] = vehicleData[4];
                    mtsVehicle[1] = vehicleData[5];
                    mtsVehicle[2] = vehicleData[6];

                    LoadVehicleMakeList(cbNtVdMake, mtsVehicle[0]);
                    LoadVehicleModelList(cbNtVdModel, mtsVehicle[0], mtsVehicle[1]);
                    LoadVehicleSeriesList(cbNtVdSeries, mtsVehicle[0], mtsVehicle[1], mtsVehicle[2]);
                }
                else
                {
                    mtsVehicle[0] = string.Empty;
                    mtsVehicle[1] = string.Empty;
                    mtsVehicle[2] = string.Empty;

                    cbNtVdMake.SelectedIndex = -1;
                    cbNtVdModel.SelectedIndex = -1;
                    cbNtVdSeries.SelectedIndex = -1;
                }

                ShowTab(mainForm.tabNtVehicleType);
            }
            catch (Exception e)
            {
                Console.WriteLine("ERROR");
                Console.WriteLine(e);
            }
        }

        /// <summary>
        /// Resolves the displayed make, model and series through the emissions database. It opens
        /// the vehicle dialog modally only when all three are found, and disposes it after it
        /// closes. An unmatched name at any level does nothing.
        /// </summary>
        private void lnkNtVdShowLimits_Click(object sender, EventArgs e)
        {
            frmNewVehicle frmVehicle;
            string sMake;
            string sModel;
            string sSeries;
            VehicleMake make;
            VehicleModel model;
            VehicleSeries series;
            EmissionsDatabase emissionsDb;
            GasSettings settings = mainForm.getSettings();

            sMake = cbNtVdMake.Text;
            sModel = cbNtVdModel.Text;
            sSeries = cbNtVdSeries.Text;
            emissionsDb = mainForm.getEmissionDb();
            make = emissionsDb.findMake(sMake);
            if (make != null)
            {
                model = emissionsDb.findModel(make, sModel);
                if (model != null)
                {
                    series = emissionsDb.findSeries(model, sSeries);
                    if (series != null)
                    {
                        frmVehicle = new frmNewVehicle(settings, make, model, series, false, mainForm);
                        frmVehicle.ShowDialog();
                        if (frmVehicle != null)
                        {
                            frmVehicle.Dispose();
                        }
                    }
                }
            }
        }

        /// <summary>
        /// UK only: the plate smoke value and the printout message exclude each other. Ticking
        /// enables the value box and clears the message selection. Unticking clears the value and
        /// opens the message list, so one of the two is always offered for btnNtVdBegin_Click to
        /// validate.
        /// </summary>
        private void cbMfgPlate_CheckChanged(System.Object sender, System.EventArgs e)
        {
            if (AutoGasLib.Config.IsBuildUK())
            {
                if (cbMfgPlate.Checked)
                {
                    txtMfgPlateValue.Enabled = true;
                    txtMfgPlateValue.Focus();
                    cbPrintOutMsg.Enabled = false;
                    cbPrintOutMsg.SelectedIndex = -1;
                }
                else
                {
                    txtMfgPlateValue.Enabled = false;
                    txtMfgPlateValue.Clear();
                    cbPrintOutMsg.Enabled = true;
                    cbPrintOutMsg.Focus();
                    cbPrintOutMsg.DroppedDown = true;
                }
            }
        }

        /// <summary>
        /// The tab being left is pushed before switching, so onButtonPrev returns to it.
        /// </summary>
        private void ShowTab(TabPage page)
        {
            tabsHistory.Add(tabs.SelectedTab);
            tabs.SelectedTab = page;
        }

        /// <summary>
        /// Fills the vehicle detail fields with defaults remembered in settings by
        /// btnNtVdBegin_Click, and in the AU build with details from the last stored test.
        /// </summary>
        private void PreloadForm()
        {
            btnNtNrStartNew.Focus();
            GasSettings settings = mainForm.getSettings();

            // Show a default value for month if blank
            if (cbNtVdMonth.Items.Count > 0)
            {
                // The stored month is 1 to 12 and maps to index month - 1, so 3 selects index 2.
                // Out-of-range values select the first entry.
                int month = settings.vehicleMonth;
                if ((month >= 1) && (month <= 12))
                {
                    cbNtVdMonth.SelectedIndex = month - 1;
                }
                else
                {
                    cbNtVdMonth.SelectedIndex = 0;
                }
            }

            // Show a default value for cylinders if blank
            if (cbNtVdCylinders.Items.Count > 0)
            {
                // The cylinder count is used directly as the index, so index 0 is a placeholder
                // entry. btnNtVdBegin_Click stores SelectedIndex back as the count, so 4 goes to
                // index 4 and is saved again as 4.
                int cylinders = settings.vehicleCylinders;
                if ((cylinders >= 1) && (cylinders <= 10))
                {
                    cbNtVdCylinders.SelectedIndex = cylinders;
                }
                else
                {
                    cbNtVdCylinders.SelectedIndex = 0;
                }
            }

            if (settings.testRegoType == GTRegoType.NumberPlate)
            {
                mainForm.lblNtVdRego.Text = "Vehicle Reg. No (VRN)";
            }
            else
            {
                mainForm.lblNtVdRego.Text = "Plant No";
            }
            // The item order must match the OdometerUnit values, because the selection is set from
            // (int)settings.unitOdometer here and cast back to OdometerUnit in btnNtVdBegin_Click.
            cbNtVdOdoType.Items.Clear();
            cbNtVdOdoType.Items.Add("Kilometer");
            cbNtVdOdoType.Items.Add("Mile");
            cbNtVdOdoType.Items.Add("Hour");
            cbNtVdOdoType.SelectedIndex = (int)settings.unitOdometer;

            LoadVehicleYearList(cbNtVdYear, settings.vehicleYear.ToString());
            // Make, model and series are loaded in that order on purpose. Setting each list's
            // selection raises its SelectedIndexChanged handler, which reloads the next list with
            // no selection, so each following call refills its list with the remembered value.
            LoadVehicleMakeList(cbNtVdMake, settings.vehicleMake);
            LoadVehicleModelList(cbNtVdModel, settings.vehicleMake, settings.vehicleModel);
            LoadVehicleSeriesList(cbNtVdSeries, settings.vehicleMake, settings.vehicleModel, settings.vehicleSeries);

            // AU only: when a stored test exists, customer, registration, VIN, body, colour,
            // odometer and engine size are prefilled from it.
            if (Config.IsBuildAU() && isRepeatLastTestAvailable())
            {
                GasTestType lastTest = new GasTestType();
                if (lastTest != null && settings != null)
                {
                    settings.readTestObject(lastTest);
                    txtNtVdCustomer.Text = lastTest.Vehicle.customer.Name;
                    txtNtVdRego.Text = lastTest.Vehicle.rego;
                    txtNtVdVin.Text = lastTest.Vehicle.vin;
                    cbNtVdBody.Text = lastTest.Vehicle.body;
                    cbNtVdColor.Text = lastTest.Vehicle.bodyColor;
                    if (settings.unitOdometer == OdometerUnit.Mi)
                    {
                        // The stored odometer is in kilometres and is shown converted and rounded
                        // to whole miles when the odometer unit is miles.
                        txtNtVdOdo.Text = ((int)Math.Round(Units.KmToMile(lastTest.Vehicle.odometerKm))).ToString();
                    }
                    else
                    {
                        txtNtVdOdo.Text = lastTest.Vehicle.odometerKm.ToString();
                    }
                    // Converts the stored cubic centimetres to litres for display, so 1598 cc
                    // shows as "1.598".
                    txtNtVdEngineL.Text = (((float)lastTest.Vehicle.engineSizeCc) / 1000.0f).ToString();
                }
            }
        }

        private void predetermineMotProcedure()
        {
            // Within the UK, the user can skip the Model & Series screen entirely.  We hence need to perform a certain calculation
            // here based on the Month/Year entered (and the vehicle type) to determine the procedure,
            // in order to disable/enable the select fields (ex: cylinders).
            if (!AutoGasLib.Config.IsBuildUK())
            {
                return;
            }
            // Only UK gas tests compute a procedure here. For other test types, procUK stays
            // Unknown, so lockDetails is false and every field is enabled.
            bool isUK_Gas = (this.testInfo.testType == TestType.GasTest);
            AutoGasLib.GTProcedure procUK = AutoGasLib.GTProcedure.Unknown;
            if (isUK_Gas)
            {
                // Get Year & Month from the screen.
                int vehicleYear = Convert.ToInt32((string)cbNtVdYear.SelectedItem);
                int vehicleMonth = cbNtVdMonth.SelectedIndex + 1;
                // The chosen fuel is written onto the global test before UpdateYearDiv is called
                // on that test.
                globalMod.gGasTest.Vehicle.fuel = this.testInfo.fuelType;
                procUK = mainForm.getGlobalModule().gGasTest.UpdateYearDiv(vehicleYear, vehicleMonth, (this.testInfo.vehicleType == VehicleType.LightVehicle));
            }  // if (isUK_Gas)
            // Fields are locked only when the UK gas procedure comes out as Idle.
            bool lockDetails = isUK_Gas && (procUK == AutoGasLib.GTProcedure.Idle);
            
            cbNtVdMake.Enabled = !lockDetails;
            cbNtVdModel.Enabled = !lockDetails;
            cbNtVdSeries.Enabled = !lockDetails;
            cbNtVdBody.Enabled = !lockDetails;
            cbNtVdColor.Enabled = !lockDetails;
            // Cylinders stay editable with accelerometer RPM because btnNtVdBegin_Click requires a
            // cylinder count for that source.
            cbNtVdCylinders.Enabled = ((testInfo.rpmType == AutoGasLib.GTRpmType.Accelerometer) || !lockDetails);   // always enabled if using accelerometer
            txtNtVdOdo.Enabled = !lockDetails;
            cbNtVdOdoType.Enabled = !lockDetails;

            txtNtVdEngineL.Enabled = !lockDetails;

            // For local data, locking also blanks the extended fields so no stale values are
            // saved. For remote data, make, model and series stay disabled whatever the procedure.
            if ((lockDetails) && (mtsVehicle[0].Length <= 0))
            {
                // local data
                clearExtendedVehicleDetails();
            }
            else if (mtsVehicle[0].Length > 0)
            {
                // MTS data - make, model and series cannot be changed
                cbNtVdMake.Enabled = false;
                cbNtVdModel.Enabled = false;
                cbNtVdSeries.Enabled = false;
            }
        }

        /// <summary>
        /// A change of year or month can change the UK procedure, so field locking is recomputed.
        /// </summary>
        private void cbNtVdYear_SelectedIndexChanged(object sender, EventArgs e)
        {
            predetermineMotProcedure();
        }

        private void cbNtVdMonth_SelectedIndexChanged(object sender, EventArgs e)
        {
            predetermineMotProcedure();
        }

        /// <summary>
        /// Setting make, model and series to -1 raises their SelectedIndexChanged handlers. Those
        /// handlers act only on index 0 or above, so no list is reloaded here.
        /// </summary>
        private void clearExtendedVehicleDetails()
        {
            cbNtVdMake.SelectedIndex = -1;
            cbNtVdModel.SelectedIndex = -1;
            cbNtVdSeries.SelectedIndex = -1;
            cbNtVdBody.SelectedIndex = -1;
            cbNtVdColor.SelectedIndex = -1;
            cbNtVdCylinders.SelectedIndex = -1;
            txtNtVdOdo.Text = string.Empty;
            cbNtVdOdoType.SelectedIndex = -1;
            txtNtVdEngineL.Text = string.Empty;

        }

        /// <summary>
        /// Clearing year and month also triggers predetermineMotProcedure through their change
        /// handlers before the extended fields are cleared.
        /// </summary>
        private void btnVhDetailsClear_Click(System.Object sender, System.EventArgs e)
        {
            txtNtVdCustomer.Text = string.Empty;
            txtNtVdRego.Text = string.Empty;
            txtNtVdVin.Text = string.Empty;

            cbNtVdYear.SelectedIndex = -1;
            cbNtVdMonth.SelectedIndex = -1;
            
            clearExtendedVehicleDetails();
        }

        /// <summary>
        /// Validates the vehicle detail fields in order and copies them into
        /// testInfo.vehicleDetail. The first invalid field shows a message, takes focus and ends
        /// the method, so the settings are not saved and the test does not start.
        /// </summary>
        private void btnNtVdBegin_Click(System.Object sender, System.EventArgs e)
        {
            // Manufacture's plate available ?
            // Questions reworded in order to make them clear
            // that the user is to choose either the manufacture's plate data or the full allowable standard data

            if (mainForm != null)
            {
                VehicleDetail veh;
                GasSettings settings = mainForm.getSettings();

                veh = testInfo.vehicleDetail;

                // ###
                // ### VEHICLE REGISTRATION (RVP53)
                // ###
                // Use Rego as vehicle identifier; this is required and ideally should be unique
                if (txtNtVdRego.Text.Length == 0)
                {
                    Misc.DisplayErrorMsg("Please enter vehicle registration number.");
                    txtNtVdRego.Focus();
                    return;
                }
                veh.rego = txtNtVdRego.Text;

                // ###
                // ### VIN (RVP55)
                // ###
                veh.vin = txtNtVdVin.Text;

                // ###
                // ### CUSTOMER (RVP56)
                // ###

                veh.customer = txtNtVdCustomer.Text;

                // ###
                // ### VEHICLE MANUFACTURER/MODEL/SERIES (RVP44/RVP45/RVP2)
                // ###

                if (mtsVehicle[0].Length <= 0)
                {
                    veh.make = cbNtVdMake.Text;
                    veh.model = cbNtVdModel.Text;
                    veh.series = cbNtVdSeries.Text;
                }
                else
                {
                    veh.make = mtsVehicle[0];
                    veh.model = mtsVehicle[1];
                    veh.series = mtsVehicle[2];
                }

                // ###
                // ### VEHICLE COLOUR (RVP48)
                // ###
                veh.color = cbNtVdColor.Text;
                // ###
                // ### VEHICLE BODY (RVP58 Code)
                // ###
                veh.body = cbNtVdBody.Text;

                // ###
                // ### VEHICLE YEAR (RVP1)
                // ###
                if (cbNtVdYear.SelectedIndex < 0)
                {
                    Misc.DisplayErrorMsg("Please select a valid year.");
                    cbNtVdYear.Focus();
                    cbNtVdYear.DroppedDown = true;
                    return;
                }

                try
                {
                    veh.year = Convert.ToInt32((string)cbNtVdYear.SelectedItem);
                }
                catch
                {
                    Misc.DisplayErrorMsg("Please select a valid year.");
                    cbNtVdYear.Focus();
                    cbNtVdYear.DroppedDown = true;
                    return;
                }

                // ###
                // ### VEHICLE Month (RVP3)
                // ###
                if (cbNtVdMonth.SelectedIndex < 0)
                {
                    Misc.DisplayErrorMsg("Please select a valid month.");
                    cbNtVdMonth.Focus();
                    cbNtVdMonth.DroppedDown = true;
                    return;
                }
                try
                {
                    // The index is zero-based, so the first month entry becomes month 1.
                    veh.month = cbNtVdMonth.SelectedIndex + 1;
                }
                catch
                {
                    Misc.DisplayErrorMsg("Please select a valid month.");
                    cbNtVdMonth.Focus();
                    cbNtVdMonth.DroppedDown = true;
                    return;
                }
                // The placeholder entries at index 0 of each list are stored as empty strings, so
                // they are neither remembered as a real make, model or series nor looked up in the
                // database.
                if (veh.make == "[Manufacturer]")
                {
                    veh.make = "";
                }
                if (veh.model == "[Model]")
                {
                    veh.model = "";
                }
                if (veh.series == "[Series]")
                {
                    veh.series = "";
                }

                // ###
                // ### ODO (RVP17/RVP58)
                // ###
                if (cbNtVdOdoType.SelectedIndex < 0)
                {
                    veh.odometerType = OdometerUnit.KM;
                }
                else
                {
                    veh.odometerType = (OdometerUnit)cbNtVdOdoType.SelectedIndex;
                    settings.unitOdometer = veh.odometerType;
                }
                // An empty odometer is stored as 0. Convert.ToInt32 rejects decimals such as
                // "12.5" and any non-digit text, which shows the error.
                if (txtNtVdOdo.Text.Length == 0)
                {
                    veh.odometer = 0;
                }
                else
                {
                    try
                    {
                        veh.odometer = Convert.ToInt32(txtNtVdOdo.Text);
                    }
                    catch
                    {
                        Misc.DisplayErrorMsg("Please enter a valid value for odometer reading.");
                        txtNtVdOdo.Focus();
                        txtNtVdOdo.SelectAll();
                        return;
                    }
                }

                // ###
                // ### ENGINE SIZE (RVP26)
                // ###
                if (txtNtVdEngineL.Text.Length == 0)
                {
                    veh.engineSizeL = 1.5f;
                }
                else
                {
                    try
                    {
                        veh.engineSizeL = Convert.ToSingle(txtNtVdEngineL.Text);
                    }
                    catch
                    {
                        Misc.DisplayErrorMsg("Please enter a valid value for engine size.");
                        txtNtVdEngineL.Focus();
                        txtNtVdEngineL.SelectAll();
                        return;
                    }
                }

                // ###
                // ### VEHICLE IMAGE
                // ###
                veh.image = null;
                // A snapshot is taken only when the webcam is enabled in settings and AttachWebcam
                // found the device.
                if (settings.webcamEnabled && webcam != null)
                {
                    veh.image = webcam.Capture();
                }

                // ###
                // ### Accel rpm sensing requires a valid # cylinders
                // ###
                if (testInfo.rpmType == GTRpmType.Accelerometer)
                {
                    // Index 0 is the placeholder entry, so the accelerometer needs index 1 or
                    // higher, which is a real cylinder count.
                    if (cbNtVdCylinders.SelectedIndex < 1)
                    {
                        Misc.DisplayErrorMsg("Please select a valid number of cylinders.");
                        cbNtVdCylinders.Focus();
                        cbNtVdCylinders.DroppedDown = true;
                        return;
                    }
                }

                // ###
                // ### NO. CYLINDERS (RVP27 Code)
                // ###
                veh.cylinders = cbNtVdCylinders.SelectedIndex;

                // ###
                // ### CUT OFF VALUE FOR EXEMPTION FROM SMOKE TEST (UK BUILD)
                // ###
                if (Config.IsBuildUK() && testInfo.testType == TestType.SmokeTest)
                {
                    if (cbMfgPlate.Checked == true)
                    {
                        try
                        {
                            veh.plateSmokeLimit = Convert.ToSingle(txtMfgPlateValue.Text);
                            veh.noPlatePrintOut = "";
                        }
                        catch
                        {
                            Interaction.MsgBox("Please enter a valid plate value for smoke limit.", MsgBoxStyle.Critical, "Manufacturer's plate value available");
                            txtMfgPlateValue.Focus();
                            txtMfgPlateValue.SelectAll();
                            return;
                        }
                    }
                    else
                    {
                        if (cbPrintOutMsg.SelectedIndex == -1)
                        {
                            Interaction.MsgBox("Please select a valid print out message.", MsgBoxStyle.Critical, "Manufacturer's plate value unavailable");
                            cbPrintOutMsg.Focus();
                            cbPrintOutMsg.DroppedDown = true;
                            return;
                        }
                        else
                        {
                            veh.plateSmokeLimit = 0;
                            veh.noPlatePrintOut = cbPrintOutMsg.SelectedItem.ToString();
                        }
                    }
                }

                // Load correlation mode
                testInfo.correlation = false;
                if (mainForm.chkNtVdCorrelation.Visible && mainForm.chkNtVdCorrelation.Checked)
                {
                    testInfo.correlation = true;
                }

                // These values are remembered and saved before the test object is built, so they
                // persist for PreloadForm even if updateTestObject then returns false.
                settings.vehicleMake = veh.make;
                settings.vehicleModel = veh.model;
                settings.vehicleSeries = veh.series;
                settings.vehicleYear = veh.year;
                settings.vehicleMonth = veh.month;
                settings.vehicleCylinders = veh.cylinders;
                settings.isChanged = true;
                settings.SaveSettings();

                if (this.updateTestObject())
                {
                    launchTestProcedure();
                }
            }  // if ( mainForm != null )
        }

        /// <summary>
        /// A repeat is offered only when settings report a stored test object; a missing settings
        /// object counts as none.
        /// </summary>
        private bool isRepeatLastTestAvailable()
        {
            bool answer = false;
            GasSettings settings = mainForm.getSettings();
            if (settings != null)
            {
                answer = settings.isTestObjectAvail();
            }
            return answer;
        }

        /// <summary>
        /// Reloads the stored test into the global test. Then it refreshes the station details,
        /// meter serial, model, version and calibration date from the meter now connected, clears
        /// the procedure page displays and launches it. When no stored test exists, or the reload
        /// fails, nothing happens.
        /// </summary>
        private void repeatLastTest()
        {
            if (isRepeatLastTestAvailable())
            {
                // Repeat last test
                if (reloadLastTest())
                {
                    if (mainForm != null)
                    {
                        // Update device serial no to meter
                        CGasMeter meter = mainForm.getMeter();
                        GasTestType test = mainForm.getTest();
                        GasSettings settings = mainForm.getSettings();

                        mainForm.lTestProcInstruction.Text = "";
                        mainForm.lTestProcCountDown.Text = "";
                        mainForm.panTestProcGraphs.Visible = false;
                        mainForm.panTestProcSmokeData.Visible = false;
                        mainForm.lbTestProcOverview.Visible = false;

                        if (meter != null && test != null)
                        {
                            // Update VTS Info with current test station details
                            test.VtsInfo.CopyFrom(settings.testStation);

                            // Update connected meter details
                            try
                            {
                                // A serial number that does not convert to an unsigned integer
                                // leaves the previous value in place.
                                test.Meter.meterSerial = Convert.ToUInt32(meter.DeviceSerialNo);
                            }
                            catch
                            {
                            }
                            if (settings.isGasAnalyser == true)
                            {
                                test.Meter.meterModel = meter.DevModelType;
                            }

                            test.Meter.meterVersion = meter.ReqInfoVersionNo();

                            if (test.Method == GTMethod.Smoke)
                            {
                                test.CalibrationDate = meter.SmokeCalibrationDate;
                            }
                            else
                            {
                                // ALL Other methods are using gas calibration date
                                test.CalibrationDate = meter.GasCalibrationDate;
                            }
                        }
                    }
                    launchTestProcedure();
                }
            }
        }

        /// <summary>
        /// Sets allowPageExit first so that leaving this page for the procedure page does not raise
        /// the abort prompt in onPageClose.
        /// </summary>
        private void launchTestProcedure()
        {
            // Allow page to exit after test procedure launched
            this.allowPageExit = true;
            mainForm.UIShowPage(mainForm.pageTestProc);
        }

        /// <summary>
        /// Reads the stored test into the main form's current test and stamps it with the current
        /// time. Smoke tests also get their plate entry from the main form by test number: text
        /// that parses as a number becomes the plate smoke limit, and anything else becomes the
        /// printout message. Returns false only when the form, test or settings are missing.
        /// </summary>
        private bool reloadLastTest()
        {
            if (mainForm != null)
            {
                if (mainForm.getTest() != null)
                {
                    GasSettings settings = mainForm.getSettings();
                    GasTestType test = mainForm.getTest();
                    if (settings != null)
                    {
                        settings.readTestObject(test);
                        if (test.Method == GTMethod.Smoke)
                        {
                            string plateVal = null;
                            try
                            {
                                float smokeLimit = Single.Parse(mainForm.GetMfgPlateVal((int)test.TestNumber));
                                test.Vehicle.mfgPlateSmokeLimit = smokeLimit;
                            }
                            catch (Exception)
                            {
                                plateVal = mainForm.GetMfgPlateVal((int)test.TestNumber);
                                test.Vehicle.mfgPlatePrintOut = plateVal;
                            }
                        }
                        test.TestDateTime = DateTime.Now;
                        return true;
                    }
                }
            }  // if( mainForm != null ) 
            return false;
        }

        /// <summary>
        /// Saves the test through settings so that isRepeatLastTestAvailable and reloadLastTest can
        /// find it later.
        /// </summary>
        private void storeTestObject(GasTestType test)
        {
            GasSettings settings = mainForm.getSettings();
            if ( settings != null )
            {
                settings.saveTestObject( test );
            }
        }

        /// <summary>
        /// Builds the global test object from testInfo, the connected meter, settings and database
        /// limits, then stores it. Returns false only when there is no form or no meter. With no
        /// meter, the user is sent to the connection page, so btnNtVdBegin_Click does not launch
        /// the procedure.
        /// </summary>
        private bool updateTestObject()
        {
            if (mainForm == null)
            {
                return false;
            }

            CGlobal cglobal = mainForm.getGlobalModule();
            GasTestType test = cglobal.gGasTest;
            ExaminerDb examiners;
            CGasMeter meter = cglobal.gGasMeter;
            examiners = mainForm.getExaminers();
            GasSettings settings = mainForm.getSettings();
            if (meter == null)
            {
                if (test.Method == GTMethod.Smoke)
                {
                    Misc.DisplayErrorMsg("Please connect the smoke meter before starting the test.");
                    mainForm.UIShowPage(mainForm.pageConnection);
                    return false;
                }
                else
                {
                    Misc.DisplayErrorMsg("Please connect the gas analyser before starting the test.");
                    mainForm.UIShowPage(mainForm.pageConnection);
                    return false;
                }
            }

            bool passengerCar;

            if (testInfo.vehicleType == VehicleType.LightVehicle)
            {
                passengerCar = true;
            }
            else
            {
                passengerCar = false;
            }

            // Test object - General
            test.TestNumber = (UInt32)(mainForm.gasDb.TotalRecords + 1);
            test.TestDateTime = DateTime.Now;
            if (testInfo.testType == TestType.SmokeTest)
            {
                test.CalibrationDate = meter.SmokeCalibrationDate;
            }
            else
            {
                // ALL Other methods are using gas calibration date
                test.CalibrationDate = meter.GasCalibrationDate;
            }

            // Test object - examiner
            test.Examiner.IdentificationNo = testInfo.examiner.id;
            test.Examiner.Name = testInfo.examiner.getFullName();
            // The examiner's test count is updated and the examiner list saved here, before the
            // test has run.
            testInfo.examiner.markNewTest();
            examiners.Save();

            // Test object - Current VTS info
            test.VtsInfo.CopyFrom(settings.testStation);

            // Test object - meter
            try
            {
                test.Meter.meterSerial = Convert.ToUInt32(meter.DeviceSerialNo);
            }
            catch
            {
            }
            if (settings.isGasAnalyser == true)
            {
                test.Meter.meterModel = meter.DevModelType;
            }
            test.Meter.meterVersion = meter.ReqInfoVersionNo();

            test.TempCheckMethod = GTTempCheckType.None;

            // Test object - RPM source
            test.RpmSource = testInfo.rpmType;

            test.IdleSpeedCheck = GTIdleSpeedCheck.UNDEF;     // Initial check by default
            test.SmokeType = GTSmokeType.UNDEF;         // Set by default; updated in SmokeTestProc()
            test.TempCheckMethod = GTTempCheckType.None;
            if (Config.IsBuildAU()){
                test.TempCheckMethod = GTTempCheckType.SENSOR; // Initialize the default value for YD Range
            }
            test.Duration = 0;
            
            // Test object - Vehicle
            test.Vehicle = new GTVehicleType();
            test.Vehicle.body = testInfo.vehicleDetail.body;
            test.Vehicle.bodyColor = testInfo.vehicleDetail.color;
            test.Vehicle.customer.Name = testInfo.vehicleDetail.customer;
            test.Vehicle.cylinders = (GTEngineType)(byte)(testInfo.vehicleDetail.cylinders);
            // Litres to cubic centimetres, so 1.6 becomes 1600.
            test.Vehicle.engineSizeCc = testInfo.vehicleDetail.engineSizeL * (float)1000.0;
            test.Vehicle.fuel = testInfo.fuelType;
            test.Vehicle.make = testInfo.vehicleDetail.make;
            test.Vehicle.model = testInfo.vehicleDetail.model;
            test.Vehicle.series = testInfo.vehicleDetail.series;

            // Odometer readings are always stored in kilometres. A reading in miles is converted
            // and rounded to the nearest kilometre. A reading in hours is copied unchanged.
            if (testInfo.vehicleDetail.odometerType == OdometerUnit.Mi)
            {
                // Odo reading is in miles, record as km
                test.Vehicle.odometerKm = (int)Math.Round(Units.MileToKm(testInfo.vehicleDetail.odometer));
            }
            else
            {
                test.Vehicle.odometerKm = testInfo.vehicleDetail.odometer;
            }
            test.Vehicle.photo = testInfo.vehicleDetail.image;
            test.Vehicle.rego = testInfo.vehicleDetail.rego;
            test.Vehicle.regoState = "";
            test.Vehicle.strokes = GTEngineStroke.FOUR_STROKE;
            test.Vehicle.vin = testInfo.vehicleDetail.vin;
            test.Vehicle.year = testInfo.vehicleDetail.year;
            test.Vehicle.month = testInfo.vehicleDetail.month;
            test.Vehicle.isPassengerCar = passengerCar;  // Override by year + month
            if (Config.IsBuildUK() && (testInfo.testType == TestType.SmokeTest))
            {
                test.Vehicle.mfgPlateSmokeLimit = testInfo.vehicleDetail.plateSmokeLimit;
                test.Vehicle.mfgPlatePrintOut = testInfo.vehicleDetail.noPlatePrintOut;
            }
            // For gas and combo tests, UpdateYearDiv sets the procedure that the gas-method choice
            // below reads from test.Procedure.
            if ((testInfo.testType == TestType.Combo) || (testInfo.testType == TestType.GasTest))
            {
                // Aqdd test procedure, etc using the vehicle's made year and month information.
                test.UpdateYearDiv(testInfo.vehicleDetail.year, testInfo.vehicleDetail.month, passengerCar);
            }

            // Test object - data
            test.Meas.LiveData = new GTGasData(meter.GasData);  // In the past, LiveData was assigned a reference to meter.GasData, but this caused some graph
                                                                // oddities since all to gas graphs were linked to meter.GasData and hence displayed almost the same thing.
            test.Meas.InitData = new GTGasData(meter.GasData);
            test.Meas.IdleData = new GTGasData();
            test.Meas.FastIdle1Data = new GTGasData();
            test.Meas.FastIdle2Data = new GTGasData();
            test.Meas.FinalData = new GTGasData();

            // Test object - limits
            test.Limits.Idle = new GTGasDataLimit();
            test.Limits.FastIdle = new GTGasDataLimit();
            
            // Reset test procedure overview displays
            mainForm.lTestProcInstruction.Text = "";
            mainForm.lTestProcCountDown.Text = "";
            mainForm.panTestProcGraphs.Visible = false;
            mainForm.panTestProcSmokeData.Visible = false;
            mainForm.lbTestProcOverview.Visible = false;
            if (mainForm.lbTestProcOverview.Items.Count > 0)
            {
                mainForm.lbTestProcOverview.SelectedIndex = 0;
            }

            // Combo tests keep GTMethod.Combo. Gas tests use Idle or AustralianBasic according to
            // the procedure. Every other test type is a smoke test.
            if (testInfo.testType == TestType.Combo)
            {
                test.Method = GTMethod.Combo;
            }
            else if( testInfo.testType == TestType.GasTest)
            {
                // Gas tests whose procedure is Catalyst, Visual, Idle or BasicEmissionTest run as idle
                // tests; every other procedure runs as acceleration/cruise.
                GTProcedure proc = test.Procedure;
                if ((proc == GTProcedure.Catalyst)
                    || (proc == GTProcedure.Visual)
                    || (proc == GTProcedure.Idle)
                    || (proc == GTProcedure.BasicEmissionTest)
                    )
                {
                    test.Method = GTMethod.Idle;
                }
                else
                {
                    test.Method = GTMethod.AustralianBasic;
                }
            }
            else
            {
                // Outside the AU build, smoke procedures depend on model year and engine type:
                // 1979 or later picks BspokeVin for non-turbo engines and SmokeTurbo for turbo
                // engines, and earlier years pick SmokeDiesel.
                test.Method = GTMethod.Smoke;
                // Update procedure based upon vehicle model year as well as engine type (RVP2)
                // Month is not known, so use 1979 as the transition
                if (!AutoGasLib.Config.IsBuildAU())
                {
                    if (test.Vehicle.year >= 1979)
                    {
                        if (testInfo.engineType == EngineType.NonTurbo)
                        {
                            test.Procedure = GTProcedure.BspokeVin;
                        }
                        else
                        {
                            test.Procedure = GTProcedure.SmokeTurbo;
                        }
                    }
                    else
                    {
                        test.Procedure = GTProcedure.SmokeDiesel;
                    }
                }
            }
            // AU only supports "MTEC Diesel Smoke"
            if (AutoGasLib.Config.IsBuildAU())
            {
                // This runs after the method choice for every test type, so in the AU build the
                // procedure is set here whatever the method.
                test.Procedure = GTProcedure.MtecDieselSmoke;
            }

            // Correlation mode
            if (testInfo.correlation == true && (test.Method == GTMethod.Smoke || test.Method == GTMethod.Idle))
            {
                if (test.Method == GTMethod.Smoke)
                {
                    test.correlation = GTCorrelationMode.SmokeCorrelation;
                }
                else if (test.Method == GTMethod.Idle)
                {
                    test.correlation = GTCorrelationMode.GasCorrelation;
                }
            }

            // ###
            // ### POPULATE LIMITS & Others
            // ###
            // Load from database
            LoadLimits(test);

            if (test.Limits.Idle.Rpm.MinLimit == GTLimit.UNDEFINED)
                test.Limits.Idle.Rpm.MinLimit = 400.0f;
            if (test.Limits.Idle.Rpm.MaxLimit == GTLimit.UNDEFINED)
                test.Limits.Idle.Rpm.MaxLimit = 1500.0f;
            if (test.Limits.FastIdle.Rpm.MinLimit == GTLimit.UNDEFINED)
                test.Limits.FastIdle.Rpm.MinLimit = 2000.0f;
            if (test.Limits.FastIdle.Rpm.MaxLimit == GTLimit.UNDEFINED)
                test.Limits.FastIdle.Rpm.MaxLimit = 7000.0f;

            // The engine (oil) temperature minimum is forced to 0 whichever source the limits came
            // from.
            test.Limits.Idle.Oil.MinLimit = 0;
            
            // Response and prelude times below 15 are raised to 15 in the settings object. They
            // are not saved here; the change persists only when settings are next saved.
            if (settings.testResponseTimeInitIdle < 15)
            {
                settings.testResponseTimeInitIdle = 15;
            }
            if (settings.testResponseTimeFastIdle < 15)
            {
                settings.testResponseTimeFastIdle = 15;
            }
            if (settings.testResponseTimeIdle < 15)
            {
                settings.testResponseTimeIdle = 15;
            }
            if (settings.testParamPreludeTime < 15)
            {
                settings.testParamPreludeTime = 15;
            }
            // Results and samples start empty, so nothing from a previous run of the same global
            // test object is carried into the new one.
            test.Results = new GTResultType();
            
            test.Meas.Samples = new List<GTGasData>();

            // MTS only applicable to the UK build
            if (Config.IsBuildUK() && (test.Method == GTMethod.Smoke)  && settings.VosaSmokeEnabled)
            {
                MotSmokeServer server = mainForm.getSmokeServer();

                if (server != null)
                {
                    if (server.CheckConnectivity())
                    {
                        // The registration is sent in upper case and trimmed, so " ab12 cde " is
                        // sent as "AB12 CDE".
                        MotSmokeVehDetail vehDetail = server.ReadVehicleInfo(test.Vehicle.rego.ToUpper().Trim());
                        if (vehDetail != null)
                        {
                            test.MotTestNumber = vehDetail.motTestNo.val;
                            test.Examiner.Name = vehDetail.testerId.val;
                            // Update vehicle details with info from VOSA if available
                            test.Vehicle.make = vehDetail.vehicleMake.val;
                            test.Vehicle.model = vehDetail.vehicleModel.val;
                            test.Vehicle.vin = vehDetail.vin.val;
                            test.Vehicle.rego = vehDetail.vrm.val;
                            // An engine size that does not convert to a number keeps the locally
                            // entered size.
                            try
                            {
                                test.Vehicle.engineSizeCc = Convert.ToSingle(vehDetail.engineSize.val);
                            }
                            catch
                            {
                            }
                        }

                        // The test parameters are requested with the registration as it stands
                        // after the vehicle lookup, which may have replaced it.
                        MotSmokeTestParam testParam = server.ReadTestParam(test.Vehicle.rego.ToUpper().Trim());
                        if (testParam != null)
                        {
                            // Smoke test procedure might be changed by MTS
                            test.vosaSmokeTestParam = testParam;
                            GTProcedure proc = (GTProcedure)testParam.testType;
                            // A procedure from the service is accepted only when it falls between
                            // BspokeVin and SmokeRPC4, which relies on the declaration order of
                            // GTProcedure, or when it is SmokeDiesel. Anything else keeps the
                            // procedure computed above.
                            if (((uint)proc >= (uint)GTProcedure.BspokeVin) && ((uint)proc <= (uint)GTProcedure.SmokeRPC4))
                            {
                                test.Procedure = proc;
                            }
                            else if (proc == GTProcedure.SmokeDiesel)
                            {
                                test.Procedure = proc;
                            }
                        }
                    }
                }
            }

            // The status is reset before storing, so a repeat of this test starts from the same
            // state.
            test.TestStatus = GTTestStatus.UNKNOWN;
            
            storeTestObject( test );
            return true;
        }

        /// <summary>
        /// Starts from empty limits. UK builds use TestLimitsEuro, other builds take clones of the
        /// settings test conditions. Unless default limits are forced, a series found in the
        /// database with conditions replaces both. Cloning keeps edits made to the test limits from
        /// changing the settings or database copies.
        /// </summary>
        private void LoadLimits(GasTestType test)
        {
          
            // Initialise as undefined
            test.Limits.Idle = new GTGasDataLimit();
            test.Limits.FastIdle = new GTGasDataLimit();

            if (mainForm != null)
            {
                // Use default or detailed
                GasSettings settings = mainForm.getSettings();
                if (Config.IsBuildUK())
                {
                    TestLimitsEuro.UpdateLimits(test);
                }
                else
                {
                    test.Limits.Idle = settings.testConditions.idle.Clone();
                    test.Limits.FastIdle = settings.testConditions.fastIdle.Clone();
                }
                if (settings.forceDefaultLimits == false)
                {
                    // Search in the db
                    EmissionsDatabase db;
                    VehicleMake make;
                    VehicleModel model;
                    VehicleSeries series;
                    db = mainForm.getEmissionDb();

                    make = db.findMake(test.Vehicle.make);
                    model = null;
                    series = null;
                    if (make != null)
                    {
                        model = db.findModel(make, test.Vehicle.model);
                        if (model != null)
                        {
                            series = db.findSeries(model, test.Vehicle.series);
                            if (series != null)
                            {
                                if (series.Conditions != null)
                                {
                                    test.Limits.Idle = series.Conditions.idle.Clone();
                                    test.Limits.FastIdle = series.Conditions.fastIdle.Clone();
                                    return;
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Each entry reads "first last (id)", and its list index equals its index in the examiner
        /// list, which checkExaminer relies on. The examiner whose id matches is selected. With no
        /// match, the first entry is selected if any exist.
        /// </summary>
        private void LoadExaminers(ComboBox listbox, string selected)
        {
            ExaminerDb examiners;
            int selectedIndex = -1;
            examiners = mainForm.getExaminers();
            cbNtVtExaminer.Items.Clear();
            for (int i = 0; i < examiners.Count; i++)
            {
                Examiner ex;
                string str;

                ex = examiners.Items[i];
                str = ex.firstName + " " + ex.lastName + " (" + ex.id + ")";
                listbox.Items.Add(str);
                if (ex.id == selected)
                {
                    selectedIndex = i;
                }
            }
            if ((selectedIndex == -1) && (cbNtVtExaminer.Items.Count > 0))
            {
                selectedIndex = 0;
            }
            if (selectedIndex != -1)
            {
                listbox.SelectedIndex = selectedIndex;
            }
        }

        /// <summary>
        /// Lists every year from 1970 to the current year. The exact text match is selected, so
        /// "1995" selects index 25. Text with no match falls back to index 0, which is 1970.
        /// </summary>
        private void LoadVehicleYearList(System.Windows.Forms.ComboBox listbox, string selected)
        {
            int selectedIndex = 0;
            listbox.Items.Clear();
            selected = selected.Trim();
            int start_year = 1970;
            int current_year = DateTime.Now.Year;
            for (int year = start_year; year <= current_year; year++)
            {
                string str = year.ToString();
                listbox.Items.Add(str);
                if (str == selected)
                {
                    selectedIndex = listbox.Items.Count - 1;
                }
            }
            listbox.SelectedIndex = selectedIndex;
            listbox.Tag = null;
        }

        /// <summary>
        /// Index 0 is the "[Manufacturer]" placeholder, which btnNtVdBegin_Click turns into an
        /// empty make. Titles are compared case-insensitively. If several titles match, the last
        /// one is selected; with no match, the placeholder is selected.
        /// </summary>
        private void LoadVehicleMakeList(ComboBox listbox, string selected)
        {
            EmissionsDatabase emissionsdb;
            int selectedIndex = 0;
            emissionsdb = mainForm.getEmissionDb();
            listbox.Items.Clear();
            listbox.Items.Add("[Manufacturer]");
            selected = selected.Trim();
            for (int i = 0; i < emissionsdb.makes.Count; i++)
            {
                string title;
                title = emissionsdb.makes[i].Title;
                listbox.Items.Add(title);
                if (title.ToUpper() == selected.ToUpper())
                {
                    selectedIndex = listbox.Items.Count - 1;
                }
            }
            // Setting the selection after Clear counts as a change, so the make handler fires and
            // reloads the model list with no preselection.
            listbox.SelectedIndex = selectedIndex;
            listbox.Tag = null;
            UserInterface ui = new UserInterface();
            listbox.DropDownWidth = ui.MaxDropDownWidth(listbox);
        }

        /// <summary>
        /// Same pattern as the make list with a "[Model]" placeholder. An unknown make leaves only
        /// the placeholder, which is then selected.
        /// </summary>
        private void LoadVehicleModelList(ComboBox listbox, string makeName, string selected)
        {
            EmissionsDatabase emissionsdb;
            emissionsdb = mainForm.getEmissionDb();
            listbox.Items.Clear();
            listbox.Items.Add("[Model]");
            VehicleMake make;
            int selectedIndex = 0;
            selected = selected.Trim();
            make = emissionsdb.findMake(makeName);
            if (make != null)
            {
                for (int i = 0; i < make.models.Count; i++)
                {
                    string title;
                    title = make.models[i].Title;
                    listbox.Items.Add(title);
                    if (title.ToUpper() == selected.ToUpper())
                    {
                        selectedIndex = listbox.Items.Count - 1;
                    }
                }
            }
            listbox.SelectedIndex = selectedIndex;
            listbox.Tag = null;

            UserInterface ui = new UserInterface();
            listbox.DropDownWidth = ui.MaxDropDownWidth(listbox);
        }

        /// <summary>
        /// Same pattern with a "[Series]" placeholder. As a side effect, activeSeries ends up as
        /// the last series of the model, or null when the make or model is unknown or the model has
        /// no series.
        /// </summary>
        private void LoadVehicleSeriesList(ComboBox listbox, string makeName, string modelName, string selected)
        {
            EmissionsDatabase emissionsdb;
            emissionsdb = mainForm.getEmissionDb();
            listbox.Items.Clear();
            listbox.Items.Add("[Series]");
            VehicleMake make;
            VehicleModel model;
            int selectedIndex = 0;
            selected = selected.Trim();
            make = emissionsdb.findMake(makeName);
            activeSeries = null;
            if (make != null)
            {
                model = emissionsdb.findModel(make, modelName);
                if (model != null)
                {
                    for (int i = 0; i < model.series.Count; i++)
                    {
                        activeSeries = model.series[i];
                        string title;
                        title = model.series[i].Title;
                        listbox.Items.Add(title);
                        if (title.ToUpper() == selected.ToUpper())
                        {
                            selectedIndex = listbox.Items.Count - 1;
                        }
                    }
                }
            }
            listbox.SelectedIndex = selectedIndex;
            listbox.Tag = null;

            UserInterface ui = new UserInterface();
            listbox.DropDownWidth = ui.MaxDropDownWidth(listbox);
        }

        /// <summary>
        /// A non-null Tag suppresses the cascade. The load methods set Tag back to null after
        /// filling. Any change of make hides the limits link and reloads models with nothing
        /// preselected, which cascades into the series list.
        /// </summary>
        private void cbNtVdMake_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (cbNtVdMake.Tag != null)
            {
                return;
            }
            this.lnkNtVdShowLimits.Visible = false;
            if (cbNtVdMake.SelectedIndex >= 0)
            {
                string sMake;
                sMake = (string)cbNtVdMake.SelectedItem;
                LoadVehicleModelList(cbNtVdModel, sMake, "");
            }
        }

        /// <summary>
        /// Reloads the series list for the chosen make and model with the placeholder selected.
        /// </summary>
        private void cbNtVdModel_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (cbNtVdModel.Tag != null)
            {
                return;
            }
            this.lnkNtVdShowLimits.Visible = false;
            if (cbNtVdModel.SelectedIndex >= 0)
            {
                string sMake;
                string sModel;
                sMake = (string)cbNtVdMake.SelectedItem;
                sModel = (string)cbNtVdModel.SelectedItem;
                LoadVehicleSeriesList(cbNtVdSeries, sMake, sModel, "");
            }

        }

        /// <summary>
        /// Index 0 is the placeholder, so only a real series can show the limits link or fill in
        /// the engine size. A series title without a litre value leaves the engine size box
        /// unchanged.
        /// </summary>
        private void cbNtVdSeries_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (cbNtVdSeries.Tag != null)
            {
                return;
            }
            this.lnkNtVdShowLimits.Visible = false;
            string sSeriesName = (string)cbNtVdSeries.SelectedItem;
            if (cbNtVdSeries.SelectedIndex >= 1)
            {
                if (sSeriesName != null)
                {
                    if (activeSeries != null)
                    {
                        this.lnkNtVdShowLimits.Visible = true;
                    }

                    string literEngVal = this.getEngineSize(sSeriesName);
                    if (literEngVal.Length > 0) { this.txtNtVdEngineL.Text = literEngVal; }
                }
            }
        }

        /// <summary>
        /// Searches the series title for "L " (case-insensitive) and parses the text back to the
        /// previous space as litres, formatted with one decimal. "2.0L Turbo" gives "2.0", and
        /// "Sedan 1.8L 4cyl" gives "1.8". Text that does not parse, such as the "Manua" before
        /// "Manual ", is skipped and the search continues after it. Returns an empty string when
        /// nothing matches.
        /// </summary>
        private string getEngineSize(string series)
        {
            string result = "";
            int stopPo = 0;
            int startPo = 0;
            string subString = null;
            var startSearchingFrom = 1;

            while (true)
            {
                // Strings.InStr is 1-based and returns 0 when there is no match, so subtracting 1
                // gives the 0-based index of the 'L', or -1, which ends the loop.
                stopPo = Strings.InStr(startSearchingFrom, series, "L ", CompareMethod.Text) - 1;
                if (stopPo < 0)
                {
                    break;
                }
                startSearchingFrom = stopPo + 2;
                // InStrRev searches backward from the 1-based position stopPo, that is, from the
                // character just before the 'L'. With no space, the token starts at index 0.
                // Otherwise it includes the leading space, which Convert.ToSingle accepts.
                startPo = Strings.InStrRev(series, " ", stopPo, CompareMethod.Text) - 1;
                if (startPo < 0) { startPo = 0; }
                subString = series.Substring(startPo, stopPo - startPo);

                float litreValue;
                try
                {
                    litreValue = Convert.ToSingle(subString);
                }
                catch
                {
                    continue;
                }
                return litreValue.ToString("0.0");
            }
            return result.Trim();
        }

        /// <summary>
        /// UK smoke tests hide the inductive, battery and accelerometer RPM options. Other UK test
        /// types show them again, because the same buttons are reused across tests.
        /// </summary>
        private void selectNextTabAfterEngineType()
        {
            if (Config.IsBuildUK())
            {
                if (testInfo.testType == TestType.SmokeTest)
                {
                    btnNtRtInductive.Visible = false;
                    btnNtRtBatt.Visible = false;
                    btnNtRtAccel.Visible = false;
                }
                else
                {
                    // Make all of them visible for processing gas and combo tests. 
                    // All of them will be invisible if it's a UK smoke
                    btnNtRtInductive.Visible = true;
                    btnNtRtBatt.Visible = true;
                    btnNtRtAccel.Visible = true;
                }
            }
            ShowTab(mainForm.tabNtRpmType);
        }

        /// <summary>
        /// Gas tests go straight to the RPM source with the three sensor options shown. Smoke and
        /// combo tests first ask for the engine type.
        /// </summary>
        private void selectNextTabAfterFuel()
        {
            if (testInfo.testType == TestType.GasTest)
            {
                btnNtRtInductive.Visible = true;
                btnNtRtBatt.Visible = true;
                btnNtRtAccel.Visible = true;
                ShowTab(mainForm.tabNtRpmType);
            }
            else
            {
                ShowTab(mainForm.tabNtEngType);
            }
        }

        private void btnNtFtPetrol_Click(System.Object sender, System.EventArgs e)
        {
            testInfo.fuelType = GTFuelType.PETROL;
            selectNextTabAfterFuel();
        }

        private void btnNtFtDiesel_Click(System.Object sender, System.EventArgs e)
        {
            testInfo.fuelType = GTFuelType.DIESEL;
            selectNextTabAfterFuel();
        }

        private void btnNtFtLPG_Click(System.Object sender, System.EventArgs e)
        {
            testInfo.fuelType = GTFuelType.LPG;
            selectNextTabAfterFuel();
        }

        private void btnNtFtCNG_Click(System.Object sender, System.EventArgs e)
        {
            testInfo.fuelType = GTFuelType.CNG;
            selectNextTabAfterFuel();
        }

        /// <summary>
        /// Disconnects any connected device, selects the gas analyser or smoke meter port, checks
        /// or joins the configured Wi-Fi network in STA or AP mode, then tries to connect up to
        /// three times. Wi-Fi warnings mark the global module offline but do not stop the
        /// connection attempts. After three failures, the user may go to the connection page, which
        /// is then recorded as leading back to this page.
        /// </summary>
        private void ConnectToDevice(GasSettings settings, bool connectToGas)
        {
            if (connectToGas)
            {
                testDevice = AutoGasLib.MeterType.GasAnalyser;
            }
            else
            {
                testDevice = AutoGasLib.MeterType.SmokeMeter;
            }

            // Free GlobalModule for new connection
            if (mainForm != null)
            {
                CGlobal globalModule = mainForm.getGlobalModule();
                if ((globalModule != null) && globalModule.IsDeviceConnected())
                {
                    if ((this.globalMod.obdCon != null) && settings.isGasAnalyser == true)
                    {
                        globalMod.gGasMeter.ReqObd2Connection(false);
                    }
                    globalModule.Disconnect();  // Cleanup network connection and thread
                    globalModule.gIsOffline = true;  // Viva-2 should not connect to the device instantly, otherwise the network port for the device could not be closed by Wi-Fi.
                }
            }
            globalMod.gIsOffline = false;

            if (testDevice == AutoGasLib.MeterType.GasAnalyser)
            {
                // The port string depends on the device type and overwrites whatever port was in
                // settings.
                settings.tcpsocket = "3017";
            }
            else
            {
                settings.tcpsocket = "3016";
            }

            // Let's allow connection for now
            isCancelled = false;
            isConnecting = true;
            isConnected = false;
            mainForm.btnConConnect.Text = "Cancel";

            // Start reconnect

            if (settings.connectionType == Channels.WIFI && settings.wifimode == WiFiModes.STA && !Config.IsSimulator())
            {
                Wifi wifi = new Wifi();
                string selectedNetwork = null;

                selectedNetwork = settings.ssidgas;

                if (string.IsNullOrEmpty(selectedNetwork.Trim()))
                {
                    var questionAnswer = Misc.MsgBox("Saved connection parameters are incomplete. Do you want to open the Connection page?",
                             MsgBoxStyle.YesNo | MsgBoxStyle.Critical | MsgBoxStyle.Question);

                    if (questionAnswer != MsgBoxResult.Yes) { return; }
                    else
                    {
                        intendedPageAfterConnection = mainForm.pageTestNew;
                        mainForm.UIShowPage(mainForm.pageConnection);
                        mainForm.btnConConnect.Text = "Connect";
                        return;
                    }
                }

                List<AccessPoint> wifiList;
                try
                {
                    wifiList = wifi.GetAccessPoints();
                }
                catch (System.Exception)
                {
                    Misc.MsgBox("Your computer is not connected to WiFi. Please turn WiFi on and try again.");
                    globalMod.gIsOffline = true;
                    return;
                }

                AccessPoint selectedAp = wifiList.Where(x => x.Name == selectedNetwork).FirstOrDefault();

                if (selectedAp != null)
                {
                    if (!selectedAp.IsConnected)
                    {
                        Misc.MsgBox("Please connect to the chosen WiFi network first.", MsgBoxStyle.Exclamation);
                        globalMod.gIsOffline = true;
                    }
                }
                else
                {
                    Misc.MsgBox("The particular WiFi network is not available.", MsgBoxStyle.Exclamation);
                    globalMod.gIsOffline = true;
                }
            }
            else if (settings.connectionType == Channels.WIFI && settings.wifimode == WiFiModes.AP && !Config.IsSimulator())
            {
                Wifi wifi = new Wifi();
                string selectedNetwork = null;

                selectedNetwork = settings.ssidgas;

                if (string.IsNullOrEmpty(selectedNetwork.Trim()))
                {
                    var questionAnswer = Misc.MsgBox("Saved connection parameters are incomplete. Do you want to open the Connection page?",
                             MsgBoxStyle.YesNo | MsgBoxStyle.Critical | MsgBoxStyle.Question);

                    if (questionAnswer != MsgBoxResult.Yes) { return; }
                    else
                    {
                        intendedPageAfterConnection = mainForm.pageTestNew;
                        mainForm.UIShowPage(mainForm.pageConnection);
                        mainForm.btnConConnect.Text = "Connect";
                        return;
                    }
                }

                List<AccessPoint> wifiList;
                try
                {
                    wifiList = wifi.GetAccessPoints();
                }
                catch (System.Exception)
                {
                    Misc.MsgBox("Your computer is not connected to WiFi. Please turn WiFi on and try again.");
                    globalMod.gIsOffline = true;
                    return;
                }

                AccessPoint selectedAp = wifiList.Where(x => x.Name == selectedNetwork).FirstOrDefault();
                if (selectedAp != null)
                {
                    AuthRequest authRequest = new AuthRequest(selectedAp);

                    if (testDevice == MeterType.GasAnalyser)
                    {
                        authRequest.Password = "<gas-analyser-wifi-password>";
                    }
                    else
                    {
                        authRequest.Password = "<smoke-meter-wifi-password>";
                    }

                    var isConnected = selectedAp.Connect(authRequest, true);  // Last argument indicates whether to strictly scan

                    if (!isConnected)
                    {
                        Misc.MsgBox("Connecting to the network " + selectedNetwork + " - is not Successful. Please make sure the test device is available to connect and try again!", MsgBoxStyle.Exclamation);

                        globalMod.gIsOffline = true;
                    }
                }
                else
                {
                    Misc.MsgBox("The particular device is not available. Please check the network name and whether WiFi is enabled in the device.", MsgBoxStyle.Exclamation);
                    globalMod.gIsOffline = true;
                }
            }

            // Stops at the first success, storing the device serial and type in settings so the
            // next start knows which device was used.
            for (int i = 0; i < 3; i++)
            {
                if (globalMod.EstablishConnection(settings, isCancelled, false))
                {
                    isConnected = true;
                    // Store to database
                    settings.serialNo = globalMod.gGasMeter.DeviceSerialNo;
                    settings.isGasAnalyser = connectToGas;
                    settings.SaveSettings();
                    break;
                }
            } // for i

            isConnecting = false;

            if (!isConnected)
            {
                var questionAnswer = Misc.MsgBox("Reconnecting has timed out. Check that the device is turned on" +
                 " and avaialable to connect.\nDo you want to open the Connection page?", MsgBoxStyle.YesNo | MsgBoxStyle.Question);

                if (questionAnswer != MsgBoxResult.Yes) { return; }
                else
                {
                    intendedPageAfterConnection = mainForm.pageTestNew;
                    mainForm.UIShowPage(mainForm.pageConnection);
                    mainForm.btnConConnect.Text = "Connect";
                    return;
                }
            }

            
        }

        /// <summary>
        /// When both devices are in use and the gas analyser is primary, it swaps the primary and
        /// secondary meters through gGasMeterTemp. For example, gas A primary and smoke B secondary
        /// become B primary and A secondary. If no device is connected, the test is cancelled and
        /// the home page shown. Only a connected device moves the wizard on to the new-or-repeat
        /// choice.
        /// </summary>
        private void btnNtTtSmokeTest_Click(System.Object sender, System.EventArgs e)
        {
            mainForm.panTestProcGraphs.Visible = false;
            mainForm.panTestProcSmokeData.Visible = false;

            intendedPageAfterConnection = null;

            GasSettings settings = mainForm.getSettings();
            testInfo.testType = TestType.SmokeTest;
            if (globalMod.connectBothDevices == true)
            {
                // Switch over device.
                // Check if there is existing gas device connected.
                // If yes, switch over it to be temporary and use the device2 instead.
                // If not, restore the original device
                if (settings.isGasAnalyser == true)
                {
                    if (mainForm != null)
                    {
                        CGlobal globalModule = mainForm.getGlobalModule();
                        if ((globalModule != null) && globalModule.IsDeviceConnected())
                        {
                            if (globalMod.obdCon != null && settings.isGasAnalyser == true)
                            {
                                globalMod.gGasMeter.ReqObd2Connection(false);
                            }
                        };
                    }
                    globalMod.gGasMeterTemp = mainForm.getGlobalModule().gGasMeter;
                    mainForm.getGlobalModule().gGasMeter = globalMod.gGasMeter2;
                    mainForm.getGlobalModule().gGasMeter2 = mainForm.getGlobalModule().gGasMeterTemp;
                    settings.isGasAnalyser = false;
                }
                else if( globalMod.IsDeviceConnected() == false )
                {
                    customMsgBox.Show("MelveZo Emission Tester", "No device found.\nThe software will now cancel the test.", CustomMsgBoxStyle.ALERT);
                    this.allowPageExit = true;
                    mainForm.UIShowPage(mainForm.pageHome);
                    mainForm.btnConConnect.Text = "Connect";
                }
                
            }

            if (globalMod.IsDeviceConnected())
            {
                testDevice = AutoGasLib.MeterType.SmokeMeter;
                settings.isGasAnalyser = false;
                settings.SaveSettings();
                ShowTab(mainForm.tabNtNewRepeat);
            }

            
        }

        /// <summary>
        /// Combo tests do no device switching or connection check here. They only need an examiner
        /// before fuel is chosen.
        /// </summary>
        private void btnNtTtCombo_Click(System.Object sender, System.EventArgs e)
        {
            testInfo.testType = TestType.Combo;
            if (this.checkExaminer())
            {
                ShowTab(mainForm.tabNtFuelType);
            }
        }

        /// <summary>
        /// Mirrors the smoke test handler: when both devices are in use and the smoke meter is
        /// primary, the meters are swapped so the gas analyser becomes primary.
        /// </summary>
        private void btnNtTtGasTest_Click(System.Object sender, System.EventArgs e)
        {
            intendedPageAfterConnection = null;

            mainForm.panTestProcGraphs.Visible = false;
            mainForm.panTestProcSmokeData.Visible = false;

            GasSettings settings = mainForm.getSettings();
            testInfo.testType = TestType.GasTest;
            if (globalMod.connectBothDevices == true)
            {
                // Switch over device.
                // Check if there is existing smoke device connected.
                // If yes, switch over it to be temporary and use the device2 instead.
                // If not, restore the original device 
                if (settings.isGasAnalyser == false)
                {
                    if (mainForm != null)
                    {
                        CGlobal globalModule = mainForm.getGlobalModule();
                        if ((globalModule != null) && globalModule.IsDeviceConnected())
                        {
                            if (globalMod.obdCon != null && settings.isGasAnalyser == true)
                            {
                                globalMod.gGasMeter.ReqObd2Connection(false);
                            }
                        };
                    }

                    globalMod.gGasMeterTemp = mainForm.getGlobalModule().gGasMeter;
                    mainForm.getGlobalModule().gGasMeter = globalMod.gGasMeter2;
                    mainForm.getGlobalModule().gGasMeter2 = mainForm.getGlobalModule().gGasMeterTemp;
                    settings.isGasAnalyser = true;
                }
                else if( globalMod.IsDeviceConnected() == false )
                {
                    customMsgBox.Show("MelveZo Emission Tester", "No device found.\nThe software will now cancel the test.", CustomMsgBoxStyle.ALERT);
                    this.allowPageExit = true;
                    mainForm.UIShowPage( mainForm.pageHome );
                    mainForm.btnConConnect.Text = "Connect";
                }
            }

            if (globalMod.IsDeviceConnected())
            {
                testDevice = AutoGasLib.MeterType.GasAnalyser;
                settings.isGasAnalyser = true;
                settings.SaveSettings();
                ShowTab(mainForm.tabNtNewRepeat);
            }


        }

        /// <summary>
        /// Nothing happens until an examiner is selected.
        /// </summary>
        private void btnNtVtTruck_Click(System.Object sender, System.EventArgs e)
        {
            // Make sure the user is not going back to this page by mistake
            if (this.checkExaminer())
            {
                testInfo.vehicleType = VehicleType.HeavyVehicle;
                if ((testInfo.testType == TestType.SmokeTest) && (AutoGasLib.Config.IsBuildUK()))
                {
                    // Never asks for fuel choices in the UK, assumes diesel until further notice
                    // Because the forthcoming predetermineMotProcedure() will have "testInfo.fuelType"
                    testInfo.fuelType = GTFuelType.DIESEL;
                    selectNextTabAfterFuel();
                }
                else
                {
                    ShowTab(mainForm.tabNtFuelType);
                }
            }
        }

        private void btnNtVtCar_Click(System.Object sender, System.EventArgs e)
        {
            // Make sure the user is not going back to this page by mistake
            if (this.checkExaminer())
            {
                // Go to next page - fuel type
                testInfo.vehicleType = VehicleType.LightVehicle;
                if ((testInfo.testType == TestType.SmokeTest) && (AutoGasLib.Config.IsBuildUK()))
                {
                    // Never asks for fuel choices in the UK, assumes diesel until further notice
                    // Because the forthcoming predetermineMotProcedure() will have "testInfo.fuelType"
                    testInfo.fuelType = GTFuelType.DIESEL;
                    selectNextTabAfterFuel();
                }
                else
                {
                    ShowTab(mainForm.tabNtFuelType);
                }
            }
        }

        /// <summary>
        /// Both engine-type buttons only record the choice. UK smoke procedures read it later in
        /// updateTestObject.
        /// </summary>
        private void btnNtEtNonturbo_Click(System.Object sender, System.EventArgs e)
        {
            testInfo.engineType = EngineType.NonTurbo;
            selectNextTabAfterEngineType();
        }

        private void btnNtEtTurbo_Click(System.Object sender, System.EventArgs e)
        {
            testInfo.engineType = EngineType.Turbo;
            selectNextTabAfterEngineType();
        }

        private void btnNtRtObd_Click(System.Object sender, System.EventArgs e)
        {
            testInfo.rpmType = GTRpmType.OBD_Engine;
            this.ShowVehicleDetailTab();
        }

        private void btnNtRtInductive_Click(System.Object sender, System.EventArgs e)
        {
            testInfo.rpmType = GTRpmType.InductivePickup;
            this.ShowVehicleDetailTab();
        }

        /// <summary>
        /// When the meter is not on AC power, the battery RPM channel needs a confirmation worded
        /// for the current device type. Answering No keeps the user on the RPM tab. With no meter
        /// connected, the click does nothing.
        /// </summary>
        private void btnNtRtBatt_Click(System.Object sender, System.EventArgs e)
        {
            CGasMeter meter;
            GasSettings settings = mainForm.getSettings();

            meter = mainForm.getMeter();
            if (meter != null)
            {
                if (meter.GasStatus.PowerMode != AutoGasLib.GASPOWERMODE.Ac)
                {
                    if (settings.isGasAnalyser)
                    {
                        if (Misc.MsgBox("The gas analyser is currently operating on DC. To measure engine RPM using battery channel, the gas analyser needs to be connected to AC.\r\n\r\nAre you sure you want to use the battery channel for sensing RPM?",
                             MsgBoxStyle.YesNo | MsgBoxStyle.Question) == MsgBoxResult.No)
                        {
                            return;
                        }
                    }
                    else
                    {
                        if (Misc.MsgBox("The smoke meter is currently operating on DC. To measure engine RPM using battery channel, the smoke meter needs to be connected to AC.\r\n\r\nAre you sure you want to use the battery channel for sensing RPM?",
                             MsgBoxStyle.YesNo | MsgBoxStyle.Question) == MsgBoxResult.No)
                        {
                            return;
                        }
                    }
                }
                testInfo.rpmType = GTRpmType.Battery;
                ShowVehicleDetailTab();
            }
        }

        private void btnNtRtAccel_Click(System.Object sender, System.EventArgs e)
        {
            testInfo.rpmType = GTRpmType.Accelerometer;
            ShowVehicleDetailTab();
        }

        private void btnNtRtManual_Click(System.Object sender, System.EventArgs e)
        {
            testInfo.rpmType = GTRpmType.Manual;
            ShowVehicleDetailTab();
        }

        /// <summary>
        /// Before showing the details tab, the correlation checkbox is made visible only for smoke
        /// tests with correlation enabled, and is unchecked each time. UK builds show the
        /// manufacturer's plate fields only for smoke tests and recompute field locking for the
        /// current choices.
        /// </summary>
        private void ShowVehicleDetailTab()
        {
            mainForm.chkNtVdCorrelation.Visible = false;
            if (AutoGasLib.Config.IsCorrelationEnabled())
            {
                if (testInfo.testType == TestType.SmokeTest)
                {
                    mainForm.chkNtVdCorrelation.Visible = true;
                }
                mainForm.chkNtVdCorrelation.Checked = false;
            }
            if (AutoGasLib.Config.IsBuildUK()){
                bool isUKSmoke = (testInfo.testType == TestType.SmokeTest);
                cbMfgPlate.Visible = isUKSmoke;
                mainForm.labelMfgPlate.Visible = isUKSmoke;
                txtMfgPlateValue.Visible = isUKSmoke;
                mainForm.labelMfgPlateValue.Visible = isUKSmoke;
                cbPrintOutMsg.Visible = isUKSmoke;
                mainForm.labelPrintOutMsg.Visible = isUKSmoke;
                predetermineMotProcedure();
            }
            ShowTab(mainForm.tabNtVehicleDetail);
            btnNtVdBegin.Focus();
        }

        /// <summary>
        /// Maps the selected entry to the examiner at the same index, stores it in testInfo and
        /// records its id as the last examiner. The settings are marked changed and saved later, in
        /// btnNtVdBegin_Click.
        /// </summary>
        private bool checkExaminer()
        {
            if (cbNtVtExaminer.SelectedIndex == -1)
            {
                Misc.DisplayErrorMsg("Please select the examiner.");
                cbNtVtExaminer.Focus();
                return false;
            }
            int selectedIndex;
            selectedIndex = cbNtVtExaminer.SelectedIndex;
            ExaminerDb examinerDb;
            examinerDb = mainForm.getExaminers();
            if (selectedIndex < examinerDb.Count)
            {
                Examiner examiner;
                examiner = examinerDb.Items[selectedIndex];
                testInfo.examiner = examiner;
                GasSettings settings;
                settings = mainForm.getSettings();
                settings.lastExaminerId = examiner.id;
                settings.isChanged = true;
            }
            return true;
        }

        private void displayVehicles()
        {
        }

        public string Title
        {
            get
            {
                return title;
            }
            set
            {
                title = value;
            }
        }

        public TabPage Page
        {
            get
            {
                return tabPage;
            }
            set
            {
                tabPage = value;
            }
        }

        /// <summary>
        /// The default button is the second one, No, so pressing Enter does not cancel the test.
        /// </summary>
        public MsgBoxResult PromptAbortTest()
        {
            return Misc.MsgBox("Are you sure you wish to cancel the test?",
                            MsgBoxStyle.YesNo | MsgBoxStyle.Question | MsgBoxStyle.DefaultButton2);
        }

        // Use command button in sidebar for next,previous and print etc.
        private void SetButtonNext(bool visible)
        {
            mainForm.UISideBarVisible_Next(visible);
        }

        private void SetButtonPrev(bool visible)
        {
            mainForm.UISideBarVisible_Back(visible);
        }

        public virtual string getTitle()
        {
            return title;
        }

        public virtual TabPage getTabPage()
        {
            return tabPage;
        }

        /// <summary>
        /// Starts each visit on the test-type tab with a new history, hides the tab headers and
        /// attaches the webcam. With a single device, only the test type matching the connected
        /// device is enabled. When both devices are in use, both types are enabled and the handlers
        /// swap meters.
        /// </summary>
        public virtual void onPageInit()
        {
            GasSettings settings = mainForm.getSettings();

            if (mainForm == null)
            {
                return;
            }

            tabsHistory = new List<TabPage>();

            mainForm.UISetupSideBar(false, false, false, false, false, true, false, false, false);
            tabs.SelectedTab = mainForm.tabNtTestType;
            btnNtNrRepeat.Visible = isRepeatLastTestAvailable();
            mainForm.UITabsHideButton(mainForm.tabsNewTest);
            displayVehicles();
            AttachWebcam();
            if (globalMod.connectBothDevices == false)
            {
                if (settings.isGasAnalyser == true)
                {
                    btnNtTtSmokeTest.Enabled = false;
                    btnNtTtGasTest.Enabled = true;
                }
                else
                {
                    btnNtTtGasTest.Enabled = false;
                    btnNtTtSmokeTest.Enabled = true;
                }
            }
            else
            {
                btnNtTtSmokeTest.Enabled = true;
                btnNtTtGasTest.Enabled = true;
            }
        }

        /// <summary>
        /// Loads examiners and form defaults, then resets the history again. allowPageExit is set
        /// false so that leaving mid-wizard asks for confirmation.
        /// </summary>
        public virtual void onPageShow()
        {
            if (mainForm == null)
            {
                return;
            }

            GasSettings settings = mainForm.getSettings();

            LoadExaminers(cbNtVtExaminer, settings.lastExaminerId);
            PreloadForm();    // Shows default value for year, month etc.
            tabsHistory = new List<TabPage>();

            allowPageExit = false;
        }


        /// <summary>
        /// Closing is refused only when it is not forced, the wizard has not launched a test, and
        /// the user does not confirm. The webcam is detached only when the page actually closes.
        /// </summary>
        public virtual bool onPageClose(bool forceClose)
        {
            if (!forceClose && !allowPageExit)
            {
                if (this.PromptAbortTest() != MsgBoxResult.Yes)
                {
                    return false;
                }
            }
            DetachWebcam();
            return true;
        }

        /// <summary>
        /// The tab control fills the page, and each choice panel is centred horizontally. For
        /// example, a 300-pixel panel on an 800-pixel page gets left 250.
        /// </summary>
        public virtual void onPageResize()
        {
            if (mainForm == null)
            {
                return;
            }

            TabControl tab = mainForm.tabsNewTest;
            tab.Left = 0;
            tab.Top = 0;
            tab.Width = tabPage.Width;
            tab.Height = tabPage.Height;

            panNtVehType.Left = (tabPage.Width / 2) - (panNtVehType.Width / 2);
            panNtFuelType.Left = (tabPage.Width / 2) - (panNtFuelType.Width / 2);
            panNtTestType.Left = (tabPage.Width / 2) - (panNtTestType.Width / 2);
            panNtRpmType.Left = (tabPage.Width / 2) - (panNtRpmType.Width / 2);
            panNtEngType.Left = (tabPage.Width / 2) - (panNtEngType.Width / 2);
            panNtNewRepeat.Left = (tabPage.Width / 2) - (panNtNewRepeat.Width / 2);
            panNtLocalOrMTS.Left = (tabPage.Width / 2) - (panNtLocalOrMTS.Width / 2);

        }

        public virtual void onButtonNext()
        {
        }

        /// <summary>
        /// Returns to the most recent tab and removes it from the history. Once the history is
        /// empty, the Back button is hidden.
        /// </summary>
        public virtual void onButtonPrev()
        {
            if (tabsHistory != null)
            {
                if (tabsHistory.Count > 0)
                {
                    tabs.SelectedTab = tabsHistory[tabsHistory.Count - 1];
                    tabsHistory.RemoveAt(tabsHistory.Count - 1);
                }

                if (tabsHistory.Count == 0)
                {
                    this.SetButtonPrev(false);
                }
            }
        }

        public virtual void onButtonCancel()
        {
            mainForm.UIShowHome();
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
        /// The webcam label is hidden first and shown again only when the device named in settings
        /// is found and attached to the picture box.
        /// </summary>
        private void AttachWebcam()
        {
            if (mainForm != null)
            {
                GasSettings settings = mainForm.getSettings();
                mainForm.label112.Hide();
                if (settings != null)
                {
                    if (settings.webcamEnabled == true)
                    {
                        webcam = WebcamDevice.FindDevice(settings.webcamName);
                        if (webcam != null)
                        {
                            webcam.Attach(mainForm.pbNtVdWebcam);
                            mainForm.label112.Show();
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Called only from onPageClose.
        /// </summary>
        private void DetachWebcam()
        {
            if (webcam != null)
            {
                webcam.Detach();
            }
        }
    } // END PageNewTest

} // namespace
