/*
 * Builds and shows the report tab for the current gas or smoke test. It fills an HTML template
 * with test data, renders ZedGraph bar and curve images into a Report folder, writes the result to
 * report.htm and opens it in the form's WebBrowser. The virtual page hooks share the form's pubsub
 * process, which ConnectWithMTS starts and which the close path, the reports button and Execute
 * may kill. Printing relies on the Internet Explorer page-setup values under the current user's
 * registry: IePrintSettingsPreserve takes a snapshot, PrintReport overwrites them with fixed
 * report settings, and IePrintSettingsRestore writes the snapshot back when the page closes.
 * onButtonMTSSub loads a certificate and RSA key from the certs folder and passes them, with the
 * test, to frmMTS.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Globalization;
using System.IO;
using System.Net.NetworkInformation;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using AutoGasLib;
using GasLibVb;
using Microsoft.Win32;
using Microsoft.VisualBasic;
using PemUtils;
using ZedGraph;

namespace AutoGasApp
{
    /// <summary>
    /// Report page and related control object for a specific tab.
    /// </summary>
    public class PageReport : MainPage
    {
        /// <summary>
        /// Registry path relative to HKEY_CURRENT_USER. It holds the page-setup values (background,
        /// header, footer, orientation, shrink-to-fit) that the WebBrowser control uses when
        /// printing.
        /// </summary>
        private const string REG_BASE_IEPRINT = "Software\\Microsoft\\Internet Explorer\\PageSetup";

        private TabPage tabPage;
        /// <summary>
        /// Owning form. The constructor, onPageResize, onButtonReports, ShowPageSetup and
        /// PrintReport check it for null; every other member uses it directly.
        /// </summary>
        private frmMainNew mainForm;

        private string title;
        /// <summary>
        /// Source of gGasTest, the test that this page reports on and submits. It is null when the
        /// page was built without a form.
        /// </summary>
        private CGlobal globalMod;
        /// <summary>
        /// Set only by ConnectWithMTS, which uses the database and the test to store a changed VRM.
        /// </summary>
        private CGasDB gasdatab;
        private GasTestType test;

        /// <summary>
        /// Path of the HTML file that the browser shows. It starts in the application root, and
        /// DisplayTestReport moves it into the Report folder. After that, the calibration
        /// certificate views also write to the moved path.
        /// </summary>
        private string htmlTempFile;
        /// <summary>
        /// JPEG copy of the vehicle photo, written next to report.htm so that the page can
        /// reference it by file path.
        /// </summary>
        private string VehiclePhotoFile;

        /// <summary>
        /// The iePrintReg_ fields hold the snapshot that IePrintSettingsPreserve reads from the
        /// registry and IePrintSettingsRestore writes back.
        /// </summary>
        private string iePrintReg_PrintBackground;
        private string iePrintReg_Footer;
        private string iePrintReg_Header;
        private string iePrintReg_Orientation;
        /// <summary>
        /// Integer read from the PageOrientation value. The string value named orientation is kept
        /// separately in iePrintReg_Orientation.
        /// </summary>
        private int iePrintReg_PageOrientation;
        private string iePrintReg_Shrink_To_Fit;
        /// <summary>
        /// Becomes true only when IePrintSettingsPreserve finishes opening the key. Modify and
        /// Restore both return at once while it is false, so the registry is changed only when
        /// there is a snapshot to restore.
        /// </summary>
        private bool iePrintReg_IsLoaded;
        /// <summary>
        /// Random token renewed by every onPageShow. Execute compares it with the key it started
        /// with to detect that the page has been shown again since then.
        /// </summary>
        private int reportKey;

        /// <summary>
        /// Set to false when the user refuses to stop the MTS process on close, and back to true by
        /// onButtonReports.
        /// </summary>
        private bool allowPageExit;
        private GasSettings settings;

        /// <summary>
        /// Fixed sets of upper-case codes. Each array's name matches a string property of the
        /// nested result classes below, such as limitsApplied or overallTestResult.
        /// </summary>
        private readonly string[] vehicleFuelType = new [] { "PETROL", "DIESEL", "LPG" };
        private readonly string[] limitsApplied = new[] { "DEFAULT", "MANUFACTURER" };
        private readonly string[] engineTempCaptureMethod = new[] { "PROBE", "OBD", "GUAGE", "FAN", "HOSE" };
        private readonly string[] engineTempTestResult = new[] { "PASS", "FAIL", "NOT_MEASURED" };
        private readonly string[] testResult = new[] { "PASS", "FAIL" };
        private readonly string[] overallTestResult = new[] { "PASSED", "FAILED" };
        private readonly string[] testType = new[] { "BET", "CAT", "NON_CAT", "FAST_PASS", "TURBO", "NON_TURBO" };

        /// <summary>
        /// One-shot 1 s timer used only as a click guard. onButtonMTSSub starts it with AutoReset
        /// off and skips its whole body while the timer is still enabled. A second click within
        /// about a second of the first therefore does nothing.
        /// </summary>
        private System.Timers.Timer testTimer = new System.Timers.Timer(1000);

        /// <summary>
        /// On a new instance iePrintReg_IsLoaded is still false, so the IePrintSettingsModify call
        /// returns without writing. IePrintSettingsPreserve then takes the snapshot. The registry
        /// is first changed later, by PrintReport. A null main is accepted, but then settings and
        /// globalMod stay null.
        /// </summary>
        public PageReport(string title, frmMainNew main, TabPage tabPage)
        {
            // Save parameters
            this.title = title;
            this.tabPage = tabPage;
            mainForm = main;
            allowPageExit = true;

            // Remember global objects
            if (main != null)
            {
                // GenerateReport, onButtonMTSSub and the certificate views depend on these
                // objects. They therefore need a page constructed with a form.
                globalMod = main.getGlobalModule();
                settings = main.getSettings();

                // Set report print options
                IePrintSettingsModify();
            }

            // Restore print settings
            IePrintSettingsPreserve();

            // Initial report path in the application root. DisplayTestReport replaces it with a
            // path in the Report subfolder, falling back to the root only if that folder cannot be
            // created.
            htmlTempFile = Misc.ApplicationRootPath() + "report.htm";
        }

        public string Title
        {
            get { return title; }
            set { this.title = value; }
        }

        public TabPage Page
        {
            get { return tabPage; }
            set { this.tabPage = value; }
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
        /// Asks whether to stop the running MTS connection. DefaultButton2 makes No the default, so
        /// pressing Enter keeps the connection.
        /// </summary>
        public MsgBoxResult PromptAbortMTSConnection()
        {
            return Misc.MsgBox("Are you sure you wish to cancel connection with MTS?",
                               MsgBoxStyle.YesNo | MsgBoxStyle.Question | MsgBoxStyle.DefaultButton2);
        }

        /// <summary>
        /// Picks up the form's two graph controls so that drawing can start, then lays out the side
        /// bar. The UK build also enables the side bar and deletes leftover work-order exchange
        /// files.
        /// </summary>
        public virtual void onPageInit()
        {
            // Remember graph controls
            zgRptGasBar = mainForm.zgRptGasBar;
            zgRptSmokeCurve = mainForm.zgRptSmokeGraph;
            // If we're on a UK build then set a few things.
            if (Config.IsBuildUK())
            {
                mainForm.UISetupSideBar(false, false, true, true, true, false, true, false, false);
                mainForm.UIEnableSideBar(true, true, true, true);
                // Delete any request/response files, just in case there's one left over from another test.
                if (File.Exists("WorkOrder_Request.txt"))
                {
                    // These file names are relative, so they are looked up in the process's
                    // current directory rather than the application root.
                    File.Delete("WorkOrder_Request.txt");
                }

                if (File.Exists("WorkOrder_Response.txt"))
                {
                    File.Delete("WorkOrder_Response.txt");
                }
            }
            else
            {
                // Same layout as the UK branch except the seventh flag, which is true there and
                // false here.
                mainForm.UISetupSideBar(false, false, true, true, true, false, false, false, false);
            }
        }
        /// <summary>
        /// Each showing draws a new key from 1 to 99999, because Random.Next's upper bound is
        /// exclusive. Any Execute timeout started before this showing then sees a different key and
        /// leaves the process alone.
        /// </summary>
        public virtual void onPageShow()
        {
            Random random = new Random();
            this.reportKey = random.Next(1, 100000);
        }
        
        /// <summary>
        /// Print settings are restored first, so they are written back even when the user then
        /// refuses to close. The method returns false only when a pubsub process exists and the
        /// user answers No. In that case the form is also marked as not closable.
        /// </summary>
        public virtual bool onPageClose(bool forceClose)
        {
            // Restore print settings
            IePrintSettingsRestore();
            if (mainForm.pubsub != null)
            {
                if(PromptAbortMTSConnection() == MsgBoxResult.Yes)
                {
                    try
                    {
                        // Kill throws if, for example, the process has already exited. The error
                        // is ignored and the reference is cleared either way, so later checks see
                        // no connection.
                        mainForm.pubsub.Kill();
                    }
                    catch
                    {
                        // Do nothing for now
                    }
                    mainForm.pubsub = null;
                    mainForm.closeAllowed = true;
                }
                else
                {
                    allowPageExit = false;
                    mainForm.closeAllowed = false;
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Stretches the browser over the tab and leaves 30 pixels free at the bottom. With Top at
        /// 0, a 600-pixel-high tab gives a 570-pixel browser.
        /// </summary>
        public virtual void onPageResize()
        {
            if (mainForm == null)
            {
                return;
            }

            WebBrowser rptView = mainForm.wbRptView;
            rptView.Left = 0;
            rptView.Top = 0;
            rptView.Width = tabPage.Width;
            rptView.Height = tabPage.Height - rptView.Top - 30;
        }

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
            // PrintReport forces the report page settings into the registry before the preview
            // opens.
            PrintReport();
        }

        public virtual void onButtonPageSetup()
        {
            ShowPageSetup();
        }

        /// <summary>
        /// Returns to the page stored in mainForm.pageIndex. If an MTS process is running, the user
        /// must first agree to stop it. Answering No leaves the page as it is.
        /// </summary>
        public virtual void onButtonReports()
        {
            allowPageExit = true;
            if (mainForm != null)
            {
                if (mainForm.pubsub != null)
                {
                    if (PromptAbortMTSConnection() == MsgBoxResult.Yes)
                    {
                        try
                        {
                            mainForm.pubsub.Kill();
                        }
                        catch
                        {
                            // Do nothing for now
                        }
                        mainForm.pubsub = null;
                        // The page switch happens only after the process reference has been
                        // cleared.
                        mainForm.UIShowPage(mainForm.pageIndex);
                    }
                }
                else
                    mainForm.UIShowPage(mainForm.pageIndex);
            }
        }

        /// <summary>
        /// Checks run in a fixed order. First it rejects tests that were already submitted, then
        /// aborted tests. At most once a second it checks internet reachability, reads the
        /// certificate properties, and loads the certificate and key. It finally creates frmMTS
        /// with the combined certificate. Every failure shows a message and returns, except a
        /// missing key file.
        /// </summary>
        public virtual void onButtonMTSSub()
        {
            if (globalMod.gGasTest.TestStatus == GTTestStatus.TEST_RECORD_SUBMITTED)
            {
                MessageBox.Show("This test has been submitted to MTS before. Please select a different test report.");
                return;
            }

            // In case the test's aborted, do not send it to MTS
            if (globalMod.gGasTest.TestStatus == GTTestStatus.ABORT)
            {
                // Aborted tests are refused before any network or certificate work starts.
                Misc.MsgBox("This is an aborted test. Aborted tests cannot be sent to the MTS.", MsgBoxStyle.OkOnly);
                return;
            }

            //check  if there's an internet connection
            if (!this.testTimer.Enabled)
            {
                // With AutoReset false, the timer fires once and then disables itself, which ends
                // the one-second guard.
                this.testTimer.AutoReset = false;
                this.testTimer.Start();
                bool isConnected = false;
                try
                {
                    // Reachability is judged by a single ping with a 3-second timeout. Any
                    // exception, such as a failed name lookup, counts as no connection.
                    Ping myPing = new Ping();
                    PingReply reply = myPing.Send("google.com", 3000);
                    if (reply.Status == IPStatus.Success)
                        isConnected = true;
                }
                catch
                {
                }

                if (!isConnected)
                {
                    MessageBox.Show("There's no internet connection. Please connect your PC to internet.");
                    return;
                }

                // Holds the non-empty lines of one .properties file from the certs folder. Their
                // order matters, because later code reads entries by index.
                List<string> certParamStr = new List<string>();
                //We will read certificate information from an external file. This way this module will work with different certificates.
                if (Directory.Exists(Misc.ApplicationRootPath() + "certs"))
                {
                    // Only the top folder is searched, and only the first entry returned is read.
                    // If there is no .properties file, the method stops with an error message.
                    string[] certFiles = Directory.GetFiles(Misc.ApplicationRootPath() + "certs", "*.properties", SearchOption.TopDirectoryOnly);
                    if (certFiles.Length > 0)
                    {
                        StreamReader certReader = new StreamReader(certFiles[0]);
                        string certParams = string.Empty;
                        while (!certReader.EndOfStream)
                        {
                            certParams = certReader.ReadLine();
                            // Blank lines are dropped before counting, so they do not affect the
                            // required count of seven.
                            if (certParams.Length > 0)
                                certParamStr.Add(certParams);
                        }
                        certReader.Close();
                    }
                    else
                    {
                        MessageBox.Show("Error: Could not open certificate properties file", "Certificate Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        return;
                    }
                }
                else
                {
                    MessageBox.Show("Error: Could not open certificate directory: " + Misc.ApplicationRootPath() + "certs", "Certificate Error",
                        MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return;
                }

                X509Certificate2 certWithKey = null;

                // Exactly seven non-empty lines are required. Any other count shows a format error
                // and stops.
                if (certParamStr.Count == 7)
                {
                    //cert params count always should be 7
                    certParamStr[0] = certParamStr[0].Substring(certParamStr[0].IndexOf("=") + 1);
                    // Like the line above, each entry keeps only the text after its first '='. For
                    // example, "name=a=b" becomes "a=b". A line with no '=' gives IndexOf -1, so
                    // Substring(0) keeps it whole.
                    certParamStr[1] = certParamStr[1].Substring(certParamStr[1].IndexOf("=") + 1);
                    certParamStr[2] = certParamStr[2].Substring(certParamStr[2].IndexOf("=") + 1);
                    certParamStr[3] = certParamStr[3].Substring(certParamStr[3].IndexOf("=") + 1);
                    certParamStr[4] = certParamStr[4].Substring(certParamStr[4].IndexOf("=") + 1);
                    certParamStr[5] = certParamStr[5].Substring(certParamStr[5].IndexOf("=") + 1);
                    certParamStr[6] = certParamStr[6].Substring(certParamStr[6].IndexOf("=") + 1);

                    // One-byte placeholder. It stays as it is when the certificate file is missing
                    // or has no Base64 body, and is still passed on to CertificateWithKey.
                    byte[] certDERbytes = new byte[1];
                    string base64String = string.Empty;

                    // Entry 2 names the certificate file and entry 3 the key file, both relative
                    // to the certs folder.
                    if (File.Exists(Misc.ApplicationRootPath() + "certs\\" + certParamStr[2]))
                    {
                        //Read raw certificate file. Strip start and end lines, then convert it to byte[]
                        using (StreamReader certReader = new StreamReader(Misc.ApplicationRootPath() + "certs\\" + certParamStr[2]))
                        {
                            string certStr = string.Empty;
                            while (!certReader.EndOfStream)
                            {
                                certStr = certReader.ReadLine();
                                // Any line containing five dashes is dropped, which removes the
                                // PEM BEGIN and END lines. The remaining lines are joined without
                                // separators before Base64 decoding.
                                if (!certStr.Contains("-----"))
                                    base64String += certStr;
                            }
                            if (base64String.Length > 0)
                                certDERbytes = Convert.FromBase64String(base64String);
                        }
                    }

                    // If the key file is missing, no frmMTS is created and no message is shown.
                    if (File.Exists(Misc.ApplicationRootPath() + "certs\\" + certParamStr[3]))
                    {
                        //this approach works for loading certificate with RSA private key
                        using (StreamReader keyReader = new StreamReader(Misc.ApplicationRootPath() + "certs\\" + certParamStr[3]))
                        {
                            // PemReader parses the PEM private key from the file stream into
                            // RSAParameters, which are then imported into a new RSA instance.
                            RSAParameters param = new PemReader(keyReader.BaseStream).ReadRsaKey();
                            RSA rsa = RSA.Create();
                            // After the import, CertificateWithKey joins the DER certificate with
                            // this key. The resulting certificate goes to a new frmMTS together
                            // with the VRM, the parsed properties, the current test and both
                            // databases.
                            rsa.ImportParameters(param);
                            // The certificate from the DER bytes alone has no private key.
                            certWithKey = frmMTS.CertificateWithKey(certDERbytes, rsa);

                            //Populate rest of the certificate parameters and pass it to MTS module
                            new frmMTS(globalMod.gGasTest.Vehicle.rego, certParamStr, certWithKey, globalMod.gGasTest, mainForm.getEmissionDb(), mainForm.getDatabase());
                        }
                    }
                }
                else
                {
                    MessageBox.Show("Error: Certificate properties file was in an invalid format", "Certificate Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return;
                }
            }
            
        }

        #region Connect with MTS

        /// <summary>
        /// Confirms the VRM with the user and stores it against the test number if it changed. It
        /// then starts PubSub.exe with the VRM as its argument. The Process is kept in
        /// mainForm.pubsub so that the close path, the reports button and Execute can kill it.
        /// </summary>
        private void ConnectWithMTS()
        {
            test = globalMod.gGasTest;
            gasdatab = mainForm.getDatabase();

            if (test.TestStatus == GTTestStatus.TEST_RECORD_SUBMITTED)
            {
                MessageBox.Show("This test has been submitted to MTS before. Please select a different test report.");
                return;
            }
            string userInput = Interaction.InputBox("Please confirm vehicle registration number.", "Test VRM", test.Vehicle.rego);

            // An empty InputBox result covers both Cancel and an empty entry.
            if (userInput == "")
            {
                MessageBox.Show("No valid VRM provided. Please try again");
                return;
            }
            inputvalue = string.Copy(userInput);
            // Normalised by removing spaces and upper-casing, so " xy1 2z" becomes "XY12Z". Input
            // made only of spaces ends up empty and is rejected below.
            inputvalue = inputvalue.Replace(" ", "");
            inputvalue = inputvalue.ToUpper();

            if (inputvalue == "")
            {
                MessageBox.Show("No valid VRM provided. Please try again");
                return;
            }

            mainForm.UIEnableSideBar(true, true, false, true);

            // Only a changed VRM is written back. UpdateRecord receives an empty GasTestType, the
            // test number, the field name "VRM", the new value and the current status.
            if (test.Vehicle.rego != inputvalue)
            {
                test.Vehicle.rego = inputvalue;
                int testNo = Convert.ToInt32((test.TestNumber));
                fieldchanged = "VRM";
                GasTestType emptyTest = new GasTestType();
                gasdatab.UpdateRecord(ref emptyTest, testNo, fieldchanged, inputvalue, test.TestStatus);
            }

            try
            {
                // Double quotes are removed from the VRM before it becomes the process argument.
                // If the start fails, mainForm.pubsub keeps its previous value.
                mainForm.pubsub = System.Diagnostics.Process.Start("PubSub.exe ", inputvalue.Replace("\"", ""));
            }
            catch
            {
                MessageBox.Show("Could not start the process for MTS connection.");
            }
        }
        #endregion

        public void onButtonEngineSpeed()
        {
        }

        #region Publish to MTS
        public virtual void onButtonMTSPub()
        {
        }
        #endregion

        /// <summary>
        /// Waits the given time, then stops the MTS process only if the page has not been shown
        /// again since the caller captured key from reportKey. For example, if Execute starts with
        /// key 42 and a later onPageShow sets reportKey to 9001, the timeout does nothing. A null
        /// or already-exited process only raises an exception that is swallowed.
        /// </summary>
        public async Task Execute(int timeoutInMilliseconds, int key)
        {
            var repKey = key;
            await Task.Delay(timeoutInMilliseconds);
            if (repKey == this.reportKey)
            {
                try
                {
                    mainForm.pubsub.Kill();
                }
                catch
                {
                    // Do nothing
                }
                mainForm.pubsub = null;
            }
        }

        #region Display Reports
        /// <summary>
        /// The snapshot is retaken after the dialog closes. IePrintSettingsRestore then writes back
        /// the values that are in the registry at that moment, not the earlier ones.
        /// </summary>
        private void ShowPageSetup()
        {
            if (mainForm != null)
            {
                mainForm.wbRptView.ShowPageSetupDialog();
            }
            IePrintSettingsPreserve();
        }

        /// <summary>
        /// Overwrites the page-setup values with the report's fixed settings before the preview.
        /// That is why closing the page must restore them. Nothing is written if no snapshot was
        /// taken.
        /// </summary>
        private void PrintReport()
        {
            IePrintSettingsModify();

            if (mainForm != null)
            {
                mainForm.wbRptView.ShowPrintPreviewDialog();
            }
        }

        /// <summary>
        /// Prints the reports.
        /// </summary>
        /// <param name="sender">
        /// sender.
        /// </param>
        /// <param name="e">
        /// EventArgs.
        /// </param>
        private void btnRptPrint_Click(object sender, EventArgs e)
        {
            PrintReport();
        }

        /// <summary>
        /// Shows the current test using the configured template path. DisplayTestReport ignores
        /// that path when report graphs are enabled.
        /// </summary>
        public void GenerateReport()
        {
            DisplayTestReport(settings.templateFile_Test);
        }

        /// <summary>
        /// Builds the report in one string, in this order. It chooses a template and draws graphs
        /// to PNG files. It then replaces $NAME$ placeholders, or deletes their table rows through
        /// RemoveRow. Next it inserts the photo and test tables and appends the station block.
        /// Finally it writes report.htm and navigates the browser to it. Placeholders that a
        /// template lacks are simply left alone by Replace.
        /// </summary>
        private void DisplayTestReport(string templateFile)
        {
            string tempData;
            string vehicleBody;
            string vehicleColor;
            string vehicleOdoMeter;
            string testData;
            string testDataMix;
            string testDataTable;
            string vehicleTestData;
            string opacityTestData;
            string gasReportData;
            string smokeReportData;

            // Output files go to a Report subfolder. If it cannot be created, they are written to
            // the application root instead.
            string dataWriteDir = Misc.ApplicationRootPath() + "Report\\";

            if (!Directory.Exists(dataWriteDir))
            {
                try
                {
                    Directory.CreateDirectory(dataWriteDir);
                }
                catch
                {
                    dataWriteDir = Misc.ApplicationRootPath();
                }
            }

            htmlTempFile = dataWriteDir + "report.htm";
            // With graphs enabled, the built-in graph template is always used. Otherwise a missing
            // template file falls back to the built-in default template.
            if (settings.reportShowGraphs)
            {
                tempData = AutoGasApp.Properties.Resources.Test_Report_Mining;
            }
            else if (File.Exists(templateFile) == false)
            {
                tempData = AutoGasApp.Properties.Resources.Default_test_report;
            }
            else
            {
                // Custom templates are read as Windows-1252 and written out as UTF-8 below, so the
                // output encoding can differ from the template's.
                tempData = File.ReadAllText(templateFile, Encoding.GetEncoding(1252));
            }

            VehiclePhotoFile = dataWriteDir + "vehicle.jpg";

            bool errorWritingReport;

            List<string> tempGraphList;
            // This local copy shadows the test field. The field that ConnectWithMTS sets is not
            // touched here.
            GasTestType test = globalMod.gGasTest;
            zgRptGasBar = mainForm.zgRptGasBar;
            zgRptSmokeCurve = mainForm.zgRptSmokeGraph;
            tempGraphList = new List<string>();
            testData = "";
            testDataMix = "";

            // Set replacements for the graphs
            if (settings.reportShowGraphs)
            {
                // Lets SaveGraph show at most one error per report. The first failure clears this
                // flag, and later failures stay silent until the next report.
                showGraphSaveErrMsg = true;

                // Set size. We do it here because we can only do it after the control has been created!
                zgRptGasBar.Width = 132;
                zgRptGasBar.Height = 200;
                zgRptSmokeCurve.Width = 800;
                zgRptSmokeCurve.Height = 229;

                // Gas bars are drawn only for the three methods that include a gas measurement.
                // Opacity-only tests skip them.
                if ((test.Method == GTMethod.AustralianBasic) ||
                    (test.Method == GTMethod.EuropeanVosa) ||
                    (test.Method == GTMethod.TEST_METHOD_GAS_AND_OPACITY))
                {
                    // The CO bar uses the ppm field or the plain CO field, depending on coAsPpm.
                    // Both variants write test_co.png.
                    if (settings.coAsPpm)
                    {
                        tempGraphList.Add(DrawBarGraph(zgRptGasBar, GasFields.CO_PPM, test, dataWriteDir + "test_co.png"));
                    }
                    else
                    {
                        tempGraphList.Add(DrawBarGraph(zgRptGasBar, GasFields.CO, test, dataWriteDir + "test_co.png"));
                    }

                    tempGraphList.Add(DrawBarGraph(zgRptGasBar, GasFields.HC, test, dataWriteDir + "test_hc.png"));

                    // A NOx bar is added only for the 5-gas (NOx) meter, so other meters show one
                    // graph fewer.
                    if (test.Meter.meterModel == DEV_MODELTYPE.FIVEGAS)
                    {
                        tempGraphList.Add(DrawBarGraph(zgRptGasBar, GasFields.NOX, test, dataWriteDir + "test_nox.png"));
                    }

                    tempGraphList.Add(DrawBarGraph(zgRptGasBar, GasFields.O2, test, dataWriteDir + "test_o2.png"));
                    tempGraphList.Add(DrawBarGraph(zgRptGasBar, GasFields.CO2, test, dataWriteDir + "test_co2.png"));
                    tempGraphList.Add(DrawBarGraph(zgRptGasBar, GasFields.RPM, test, dataWriteDir + "test_rpm.png"));

                    // DrawBarGraph returns the file path even when saving failed, so every drawn
                    // graph gets an img tag. A four-gas meter gives five tags (CO, HC, O2, CO2,
                    // RPM), and a five-gas meter gives six.
                    for (int i = 0; i < tempGraphList.Count; i++)
                    {
                        if (tempGraphList[i] != null)
                        {
                            testData = testData + "<img src=\"" + tempGraphList[i] + "\" border=0>";
                        }
                    }

                    testData += "<br><br>";
                }

                // The combined gas-and-opacity method gets both the gas bars above and this curve.
                if ((test.Method == GTMethod.TEST_METHOD_OPACITY) ||
                    (test.Method == GTMethod.TEST_METHOD_GAS_AND_OPACITY))
                {
                    string dataDir = dataWriteDir + "test_opacity.png";
                    float limitValue;

                    // The limit line follows the smoke unit: the opacity maximum as it is, or the
                    // same maximum converted to absorption. Without reportShowLimitOnGraph,
                    // GTLimit.UNDEFINED is passed. DrawLineGraph draws a limit line only for
                    // values above zero.
                    if (settings.unitSmoke == SmokeUnit.Opacity)
                    {
                        if (settings.reportShowLimitOnGraph)
                        {
                            limitValue = test.Limits.FastIdle.Opacity.MaxLimit;
                        }
                        else
                        {
                            limitValue = GTLimit.UNDEFINED;
                        }
                        DrawSmokeCurve(zgRptSmokeCurve, GasFields.SMOKEOPACITY, test, dataDir, limitValue);
                    }
                    else
                    {
                        if (settings.reportShowLimitOnGraph)
                        {
                            limitValue = Opacity.ToAbsorption(test.Limits.FastIdle.Opacity.MaxLimit, Units.EOPL_215_UNFILTERED);
                        }
                        else
                        {
                            limitValue = GTLimit.UNDEFINED;
                        }
                        DrawSmokeCurve(zgRptSmokeCurve, GasFields.SMOKEABSORPTION, test, dataDir, limitValue);
                    }

                    // Test Graph on second page
                    testDataMix = "<img src=\"" + dataDir + "\" border=0>";
                    testDataMix += "<br><br>";
                }
            }

            // Remove rows where fields don't apply
            vehicleBody = test.Vehicle.body;
            vehicleColor = test.Vehicle.bodyColor;

            // A null or empty body or colour is replaced, so neither cell is left blank: the body
            // becomes "Undefined" and the colour "--".
            if (vehicleBody == null)
                vehicleBody = "";
            
            if (vehicleColor == null)
                vehicleColor = "";

            if (vehicleBody.Length == 0)
            {
                vehicleBody = "Undefined";
            }
            if (vehicleColor.Length == 0)
            {
                vehicleColor = "--";
            }

            // Replace changes every occurrence of a placeholder. For fields hidden through
            // RemoveRow, only the first row containing the placeholder is removed.
            tempData = tempData.Replace("$OPERATORID$", test.Examiner.Name);
            tempData = tempData.Replace("$TESTNO$", test.TestNumber.ToString());
            tempData = tempData.Replace("$TESTDATE$", test.TestDateTime.ToString());
            tempData = tempData.Replace("$SOFTWAREVERSION$", "2.00.18");
            tempData = tempData.Replace("$CALIBDATE$", test.CalibrationDate.ToShortDateString());
            tempData = tempData.Replace("$METHODLOADING$", GasTypes.ToString(settings.testMethodLoading));
            tempData = tempData.Replace("$METHODSAMPLING$", GasTypes.ToString(settings.testMethodSampling));

            // Only the opacity-only method labels the serial as a smoke meter. The combined method
            // keeps the gas analyser label.
            if (test.Method == GTMethod.TEST_METHOD_OPACITY)
            {
                tempData = tempData.Replace("$SERIALLABEL$", "Smoke Meter Serial No.");
            }
            else
            {
                tempData = tempData.Replace("$SERIALLABEL$", "Gas Analyser Serial No.");
            }

            tempData = tempData.Replace("$METERSERIAL$", test.Meter.meterSerial.ToString());
            
            if (settings.reportShowBody)
            {
                tempData = tempData.Replace("$VEHICLEBODY$", vehicleBody);
                tempData = tempData.Replace("$VEHICLECOLOR$", vehicleColor);
            }
            else
            {
                // RemoveRow deletes the whole row around the placeholder, so hidden fields leave
                // no empty row behind.
                tempData = RemoveRow(tempData, "$VEHICLEBODY$");
                tempData = RemoveRow(tempData, "$VEHICLECOLOR$");
            }

            if (settings.reportShowVin)
            {
                tempData = tempData.Replace("$VEHICLEVIN$", test.Vehicle.vin);
            }
            else
            {
                tempData = RemoveRow(tempData, "$VEHICLEVIN$");
            }

            // Vehicle year
            if (settings.reportShowYearOfManufacture)
            {
                // Shows the year, a space and the first three letters of the current culture's
                // month name; month 3 in an English culture gives "Mar". test.Vehicle.month must
                // be a month number that GetMonthName accepts.
                tempData = tempData.Replace("$VEHICLEYEAR$", test.Vehicle.year.ToString() + " " + CultureInfo.CurrentCulture.DateTimeFormat.GetMonthName(test.Vehicle.month).Substring(0, 3));
            }
            else
            {
                tempData = RemoveRow(tempData, "$VEHICLEYEAR$");
            }

            // Remove cylinders if we don't want them on the report
            if (settings.reportShowCylinders)
            {
                tempData = tempData.Replace("$VEHICLECYLINDER$", GasTypes.ToString(test.Vehicle.cylinders));
            }
            else
            {
                tempData = RemoveRow(tempData, "$VEHICLECYLINDER$");
            }

            tempData = tempData.Replace("$CUSTOMERNAME$", test.Vehicle.customer.Name);
            tempData = tempData.Replace("$VEHICLEREGO$", test.Vehicle.rego);
            tempData = tempData.Replace("$VEHICLEMAKE$", test.Vehicle.make);
            tempData = tempData.Replace("$VEHICLEMODEL$", test.Vehicle.model);
            tempData = tempData.Replace("$VEHICLESERIES$", test.Vehicle.series);
            tempData = tempData.Replace("$VEHICLEFUELTYPE$", GasTypes.ToString(test.Vehicle.fuel));
            tempData = tempData.Replace("$VEHICLERPMTYPE$", GasTypes.ToString(test.RpmSource));
            
            // If we cannot identify the engine capacity, the remove the row.
            if (settings.reportShowEngineCc)
            {
                // Format "0,0" inserts the thousands separator, so 1998 becomes "1,998 cc" in an
                // English culture.
                tempData = tempData.Replace("$VEHICLECC$", Strings.Format(test.Vehicle.engineSizeCc, "0,0") + " cc");
            }
            else
            {
                tempData = RemoveRow(tempData, "$VEHICLECC$");
            }

            switch (settings.unitOdometer)
            {
                case OdometerUnit.MILE:
                    // The stored value is always in km. For miles it is converted and rounded to a
                    // whole number, and for HOURS the stored number is shown unchanged
                    // with "hours".
                    vehicleOdoMeter = Strings.Format(Math.Round(Units.KmToMile((double)test.Vehicle.odometerKm)), "0,0") + " mile";
                    break;
                case OdometerUnit.HOURS:
                    vehicleOdoMeter = Strings.Format(test.Vehicle.odometerKm, "0,0") + " hours";
                    break;
                default:
                    vehicleOdoMeter = Strings.Format(test.Vehicle.odometerKm, "0,0") + " km";
                    break;
            }

            tempData = tempData.Replace("$VEHICLEODO$", vehicleOdoMeter);
            // Receives the gas bar img tags. It is empty when graphs are off or the method has no
            // gas part.
            tempData = tempData.Replace("$GASTESTGRAPHS$", testData);

            string vehiclePhotoTag = "";
            // The photo is drawn onto a new bitmap of the same size held by the form's pbRptSnap,
            // and that bitmap is saved as JPEG. The page shows the saved file at 250 pixels wide.
            if (test.Vehicle.photo != null)
            {
                mainForm.pbRptSnap.Image = new Bitmap(test.Vehicle.photo.Width, test.Vehicle.photo.Height);
                Graphics tempGraph = Graphics.FromImage(mainForm.pbRptSnap.Image);

                try
                {
                    // draw the vehicle image on a white background
                    tempGraph.DrawImage(test.Vehicle.photo, 0, 0, mainForm.pbRptSnap.Image.Width, mainForm.pbRptSnap.Image.Height);
                }
                catch (Exception drawEx)
                {
                    // Drawing and saving failures are only logged and do not stop the report.
                    Misc.LogError("Error converting vehicle image.", drawEx.Message);
                }

                try
                {
                    using (FileStream fs = new FileStream(VehiclePhotoFile, FileMode.Create))
                    {
                        mainForm.pbRptSnap.Image.Save(fs, ImageFormat.Jpeg);
                    }
                }
                catch (Exception saveEx)
                {
                    Misc.LogError("Error saving vehicle image.", saveEx.Message);
                }
                tempGraph.Dispose();
                tempGraph = null;
                vehiclePhotoTag = "<img src=\"" + VehiclePhotoFile + "\" border=0 width=250>";
            }

            tempData = tempData.Replace("$WEBCAMPHOTO$", vehiclePhotoTag);

            // Generate Gas Test Summary Report.
            gasReportData = "";
            smokeReportData = "";
            // GenerateHtmlReport returns a combined table and fills the separate gas and smoke
            // parts through the ref arguments.
            testDataTable = globalMod.gGasTest.GenerateHtmlReport(settings, ref gasReportData, ref smokeReportData);
            vehicleTestData = gasReportData;
            opacityTestData = smokeReportData;

            // When neither part is filled, the combined table stands in as the gas part. Otherwise
            // each non-empty part is framed by <hr> rules. testDataTable is then rebuilt as the
            // gas part followed by the smoke part.
            if (vehicleTestData.Length == 0 && smokeReportData.Length == 0)
            {
                vehicleTestData = testDataTable;
            }
            else
            {
                if (opacityTestData.Length > 0)
                {
                    opacityTestData = "<hr>" + opacityTestData + "<hr>";
                }
                if (vehicleTestData.Length > 0)
                {
                    vehicleTestData = "<hr>" + vehicleTestData + "<hr>";
                }
            }
            testDataTable = vehicleTestData + opacityTestData;

            tempData = tempData.Replace("$TESTDATATABLE$", testDataTable);
            tempData = tempData.Replace("$GAS_TESTDATATABLE$", vehicleTestData);
            // Receives the opacity curve tag. It is empty when graphs are off or the method has no
            // smoke part.
            tempData = tempData.Replace("$SMOKE_TESTGRAPH$", testDataMix);
            tempData = tempData.Replace("$SMOKE_TESTDATATABLE$", opacityTestData);

            // Each section title appears only when its section has content.
            if (vehicleTestData.Length > 0)
            {
                tempData = tempData.Replace("$GASREPORTTITLE$", "Raw Gas Test Results");
            }
            else
            {
                tempData = tempData.Replace("$GASREPORTTITLE$", "");
            }

            if (opacityTestData.Length > 0)
            {
                tempData = tempData.Replace("$SMOKEREPORTTITLE$", "DPM Test Results");
            }
            else
            {
                tempData = tempData.Replace("$SMOKEREPORTTITLE$", "");
            }
            // Spans that hold only a non-breaking space are emptied.
            tempData = tempData.Replace(">&nbsp;</span>", "></span>");

            // The station name, number and address are appended after the whole template text, not
            // placed at a placeholder.
            if (settings.reportShowVts)
            {
                testData = "<table width=\"100%\" border=0>";
                testData = testData + "<tr><td><font face=\"Arial\">" + settings.testStation.Name + "</font></td></tr>" + "\r\n";
                testData = testData + "<tr><td><font face=\"Arial\">" + settings.testStation.Number + "</font></td></tr>" + "\r\n";
                testData = testData + "<tr><td><font face=\"Arial\">" + settings.testStation.Address + "</font></td></tr>" + "\r\n";
                testData += "</table>";
            }
            else
            {
                testData = "";
            }
            tempData = tempData + "<br><br>" + testData;

            errorWritingReport = false;

            // report.htm is rewritten on every call, replacing the previous report.
            try
            {
                File.WriteAllText(htmlTempFile, tempData, Encoding.UTF8);
            }
            catch (Exception makeEx)
            {
                errorWritingReport = true;
                Misc.DisplayErrorMsg("Failed to write report file: " + htmlTempFile +
                                     "\r\n\r\n" + makeEx.Message);
            }
            // If the file could not be written, the browser receives the HTML text directly. The
            // img tags still point at the files written above.
            if (System.IO.File.Exists(htmlTempFile) && !errorWritingReport)
            {
                try
                {
                    mainForm.wbRptView.Navigate(new Uri(htmlTempFile));
                }
                catch (Exception navEx)
                {
                    Misc.DisplayInfoMsg("Failed to open the report file.\r\n" + navEx.Message);
                }
            }
            else
            {
                // Last resort solution to display the report if the file copy fails.
                try
                {
                    mainForm.wbRptView.DocumentText = tempData;
                }
                catch
                {
                    // Do nothing.
                }
            }
        }
        #endregion


        /// <summary>
        /// Writes the control's current image as a PNG. A null or empty path means there is nothing
        /// to save, and the method returns true. It returns false when capturing the image or
        /// writing the file fails.
        /// </summary>
        private bool SaveGraph(ZedGraphControl graph, string filepath)
        {
            if (filepath != null && filepath.Length != 0)
            {
                Bitmap bitMap;
                try
                {
                    // GetImage captures the graph as it is now, so the graph must be drawn first,
                    // as both draw methods do before calling here.
                    bitMap = new Bitmap(graph.GetImage());
                }
                catch (Exception exGI)
                {
                    if (showGraphSaveErrMsg)
                    {
                        Misc.DisplayErrorMsg("Could not generate graph image for file '" + filepath + "'.\r\n", exGI);
                        showGraphSaveErrMsg = false;
                    }
                    return false;
                }

                try
                {
                    // Through a FileStream, so the path is opened as the report file's is
                    using (FileStream fs = new FileStream(filepath, FileMode.Create))
                    {
                        bitMap.Save(fs, ImageFormat.Png);
                    }
                }
                catch (Exception exSG)
                {
                    if (showGraphSaveErrMsg)
                    {
                        Misc.DisplayErrorMsg("Could not save graph file to '" + filepath + "' file.\r\n", exSG);
                        showGraphSaveErrMsg = false;
                    }
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Draws one gas field's idle and fast-idle bars on the shared control and saves the image.
        /// Because the same control is reused for every field, each save must happen before the
        /// next draw. Returns graphFile unchanged.
        /// </summary>
        private string DrawBarGraph(ZedGraphControl graph, GasFields field, GasTestType test, string graphFile)
        {
            string graphTitle = "";
            string graphUnit, graphFormat;

            graphUnit = graphTitle;
            graphFormat = graphTitle;

            graphTitle = GasTestType.GetTitle(field);
            graphUnit = GasTestType.GetUnit(field);
            graphFormat = GasTestType.GetFormat(field);

            float idleValue;
            
            // Australian builds take the idle bar from InitData and other builds from IdleData.
            // The second bar always comes from FastIdle1Data.
            if (Config.IsBuildAU())
            {
                idleValue = GasTestType.GetValue(field, test.Meas.InitData);
            }
            else
            {
                idleValue = GasTestType.GetValue(field, test.Meas.IdleData);
            }

            float fastIdleValue = GasTestType.GetValue(field, test.Meas.FastIdle1Data);

            // Idle is drawn green and fast idle red.
            DrawBarGraph(graph, graphTitle, graphUnit, graphFormat, idleValue, fastIdleValue, Color.Green, Color.Red);

            if (graphFile != null)
            {
                SaveGraph(graph, graphFile);
            }

            return graphFile;
        }

        /// <summary>
        /// Plots one smoke field across the stored samples on the shared curve control, with an
        /// optional flat limit line. It then saves the image and returns graphFile unchanged.
        /// </summary>
        private string DrawSmokeCurve(ZedGraphControl graph, GasFields field, GasTestType test, string graphFile, double limitValue)
        {
            string graphTitle = "";
            string graphUnit, graphFormat;

            graphUnit = graphTitle;
            graphFormat = graphTitle;

            graphTitle = GasTestType.GetTitle(field);
            graphUnit = GasTestType.GetUnit(field);
            graphFormat = GasTestType.GetFormat(field);

            List<double> graphData = new List<double>();

            // Without a samples list the curve is empty, and the limit line has no points either,
            // because it is built with one point per data value.
            if (test.Meas.Samples != null)
            {
                // Fewer than 60 samples are all plotted. From 60 samples up, the length becomes
                // the index of the last positive sample at index 60 or later, or stays 60. That
                // sample itself is not plotted, because the loop below stops before it. Example:
                // 100 samples whose last positive value is at index 80 plot indices 0 to 79.
                int sampleCount = test.Meas.Samples.Count;

                // Min Size = 60
                if (test.Meas.Samples.Count >= 60)
                {
                    sampleCount = 60;
                    for (int i = 60; i < test.Meas.Samples.Count; i++)
                    {
                        if (GasTestType.GetValue(field, test.Meas.Samples[i]) > 0)
                        {
                            sampleCount = i;
                        }
                    }
                }

                for (int i = 0; i < sampleCount; i++)
                {
                    double value = GasTestType.GetValue(field, test.Meas.Samples[i]);
                    graphData.Add(value);
                }
            }
            // The measured curve is drawn in blue.
            DrawLineGraph(graph, graphTitle, graphUnit, graphFormat, graphData, limitValue, Color.Blue);

            if (graphFile != null)
            {
                SaveGraph(graph, graphFile);
            }

            return graphFile;
        }

        /// <summary>
        /// Clears the pane and draws the data as a line with star markers. For a limit above zero
        /// it adds a red dash-dot-dot line at that constant value, with one point per data value.
        /// Fonts are set to 26 and the legend sits at the bottom centre. Returns true in every
        /// case.
        /// </summary>
        private static bool DrawLineGraph(ZedGraphControl graph, string title, string unit, string format, List<double> data, double limitValue, Color color)
        {
            GraphPane pane = graph.GraphPane;
            float fontSize;

            List<double> dataLimit = new List<double>();
            if (limitValue > 0)
            {
                for (int i = 0; i < data.Count; i++)
                {
                    dataLimit.Add(limitValue);
                }
            }

            pane.CurveList.Clear();
            pane.GraphObjList.Clear();

            fontSize = 26f;

            // No X values are passed, so points are placed by their position in the list.
            LineItem myCurve = pane.AddCurve(title, null, data.ToArray(), color);
            myCurve.Line.IsAntiAlias = false;
            myCurve.Line.IsSmooth = false;
            myCurve.Line.Width = 2;
            myCurve.Symbol.Type = SymbolType.Star;
            myCurve.Symbol.IsVisible = true;

            // Add limits line if applicable
            if (dataLimit.Count > 0)
            {
                LineItem limitCurve = pane.AddCurve("Limit", null, dataLimit.ToArray(), Color.Red);
                limitCurve.Symbol.IsVisible = false;
                limitCurve.Line.Style = DashStyle.DashDotDot;
            }

            pane.Title.Text = title;
            // The title text is set but hidden; the legend carries the series name instead.
            pane.Title.IsVisible = false;
            pane.Title.FontSpec.Size = fontSize;

            pane.XAxis.IsVisible = true;
            pane.XAxis.MajorTic.IsBetweenLabels = true;
            pane.XAxis.MinorGrid.IsVisible = false;
            pane.XAxis.MinorTic.IsAllTics = false;
            pane.XAxis.Scale.FontSpec.Size = fontSize;
            pane.XAxis.Title.FontSpec.Size = fontSize;
            pane.XAxis.Title.IsVisible = true;
            pane.XAxis.Title.Text = "Sec";
            pane.XAxis.Type = AxisType.Linear;

            pane.YAxis.IsVisible = true;
            pane.YAxis.MajorGrid.IsVisible = true;
            pane.YAxis.MinorTic.IsAllTics = false;
            pane.YAxis.Scale.FontSpec.Size = fontSize;

            pane.YAxis.Title.Text = unit;
            pane.YAxis.Title.FontSpec.Size = fontSize;

            pane.YAxis.Type = AxisType.Linear;

            pane.Legend.IsVisible = true;
            pane.Legend.FontSpec.Size = fontSize;
            pane.Legend.Position = LegendPos.BottomCenter;

            pane.Border.IsVisible = false;

            // AxisChange recomputes the scales for the new data before Refresh repaints the
            // control.
            graph.AxisChange();
            graph.Refresh();

            Thread.Sleep(100);
            return true;
        }

        /// <summary>
        /// Builds a two-category clustered bar chart. The idle series has its value in the first
        /// slot and 0 in the second, and the fast series is the reverse, so each category shows one
        /// visible bar. Legend entries read like "IDLE = 1.5 %", using the field's format and unit.
        /// </summary>
        private static bool DrawBarGraph(ZedGraphControl graph, string title, string unit, string format, float idleValue, float fastIdleValue, Color idleColor, Color fidleColor)
        {
            GraphPane pane = graph.GraphPane;
            string[] titles = new string[2];
            double[] idleValues = new double[2];
            double[] fidleValues = new double[2];

            titles[0] = "IDLE";
            titles[1] = "STALL"; //fast_idle

            // The second category is labelled STALL when the build treats fast idle as stall, and
            // FAST otherwise.
            if (Config.IsFastIdleAsStall() == false)
            {
                titles[1] = "FAST";
            }

            idleValues[0] = idleValue;
            idleValues[1] = 0;
            fidleValues[0] = 0;
            fidleValues[1] = fastIdleValue;

            pane.CurveList.Clear();
            pane.GraphObjList.Clear();

            TextObj ioText;
            TextObj fioText;
            float fontSize = (float)26.0;

            string s1 = titles[0] + " = " + idleValue.ToString(format) + " " + unit;
            string s2 = titles[1] + " = " + fastIdleValue.ToString(format) + " " + unit;

            BarItem idleBar;
            BarItem fastIdleBar;

            idleBar = pane.AddBar(s1, null, idleValues, idleColor);
            fastIdleBar = pane.AddBar(s2, null, fidleValues, fidleColor);
            idleBar.Bar.Fill = new Fill(idleColor, Color.White, idleColor);
            fastIdleBar.Bar.Fill = new Fill(fidleColor, Color.White, fidleColor);

            // Each value label is placed at its bar's X position, 2 above the bar's value, so the
            // number sits over the bar.
            ioText = new TextObj(idleValue.ToString(format), idleBar.Points[0].X, idleBar.Points[0].Y + 2);
            ioText.FontSpec.Border.IsVisible = false;
            ioText.FontSpec.Size = fontSize;
            pane.GraphObjList.Add(ioText);
            fioText = new TextObj(fastIdleValue.ToString(format), fastIdleBar.Points[1].X, fastIdleBar.Points[1].Y + 2);
            fioText.FontSpec.Border.IsVisible = false;
            fioText.FontSpec.Size = fontSize;
            pane.GraphObjList.Add(fioText);

            pane.Title.Text = title;
            pane.Title.IsVisible = true;
            pane.Title.FontSpec.Size = fontSize;

            pane.XAxis.IsVisible = true;
            pane.XAxis.MajorTic.IsBetweenLabels = true;
            pane.XAxis.MinorGrid.IsVisible = false;
            pane.XAxis.MinorTic.IsAllTics = false;
            pane.XAxis.Scale.FontSpec.Size = fontSize;
            pane.XAxis.Scale.TextLabels = titles;
            pane.XAxis.Title.FontSpec.Size = fontSize;
            pane.XAxis.Title.IsVisible = false;
            pane.XAxis.Title.Text = "Sec";
            // Type is set to Linear and then to Text. The last assignment makes the X axis use the
            // titles array as its labels.
            pane.XAxis.Type = AxisType.Linear;
            pane.XAxis.Type = AxisType.Text;

            pane.YAxis.IsVisible = true;
            pane.YAxis.MajorGrid.IsVisible = true;
            pane.YAxis.MinorTic.IsAllTics = false;
            pane.YAxis.Scale.FontSpec.Size = fontSize;
            pane.YAxis.Title.Text = unit;
            pane.YAxis.Title.FontSpec.Size = fontSize;
            pane.YAxis.Type = AxisType.Linear;

            pane.Legend.IsVisible = true;
            pane.Legend.FontSpec.Size = fontSize;
            pane.Legend.Position = LegendPos.BottomCenter;
            pane.Legend.Border.IsVisible = false;
            pane.Border.IsVisible = false;

            pane.BarSettings.Type = BarType.Cluster;
            graph.AxisChange();
            graph.Refresh();

            Thread.Sleep(50);
            return true;
        }

        /// <summary>
        /// Removes the whole table row containing the first occurrence of find. IndexOf gives a
        /// 0-based offset, while the VB InStrRev and InStr calls use 1-based positions, which the
        /// Substring arithmetic converts back. Example: in
        /// "&lt;tr&gt;&lt;td&gt;$X$&lt;/td&gt;&lt;/tr&gt;Z", $X$ is at offset 8, "&lt;tr" is found
        /// at position 1 and "&lt;/tr&gt;" at 17, so the result is "Z". The source comes back
        /// unchanged when find is missing, sits at offset 0, or has no enclosing tags. Tag matching
        /// ignores case.
        /// </summary>
        private string RemoveRow(string source, string find)
        {
            // Locate name in Source
            int RowOff = source.IndexOf(find);

            // Some fields are null so we no longer exist
            if (RowOff > 0)
            {
                // Find start (go back)
                int StartOff = Strings.InStrRev(source, "<tr", RowOff - 1, CompareMethod.Text);

                // If we found a start tag then find the end
                if (StartOff > 0)
                {
                    // Find end (go forward)
                    int EndOff = Strings.InStr((StartOff + 1), source, "</tr>", CompareMethod.Text);

                    // If found then strip out the entire row
                    if (EndOff > 0)
                    {
                        // StartOff - 1 is the 0-based index of "<tr", and EndOff + 4 is the
                        // 0-based index just past the five-character "</tr>".
                        string sBefore = source.Substring(0, (StartOff - 1));
                        string sAfter = source.Substring((EndOff + 4));
                        source = sBefore + sAfter;
                    }
                }
            }
            return source;
        }

        /// <summary>
        /// Renders a gas calibration certificate into HTML through CGasMeter, writes it to
        /// htmlTempFile and shows it in the browser. A null cert does nothing. A failing or empty
        /// render shows a warning and leaves the browser as it was.
        /// </summary>
        public void DisplayGasCertificate(GasCalibCert cert)
        {
            StringBuilder sb = new StringBuilder("");

            if (cert == null)
            {
                return;
            }

            if (CGasMeter.PrintGasCalibrationCertificate(ref sb, ref cert, null) != GasCode.GAS_CODE_OK || sb.Length == 0)
            {
                Misc.MsgBox("Could not generate calibration certificate report.", MsgBoxStyle.Exclamation);
                return;
            }

            String reportText = sb.ToString();

            try
            {
                File.WriteAllText(htmlTempFile, reportText, Encoding.UTF8);
            }
            catch (Exception exWrite)
            {
                Misc.DisplayErrorMsg("Unexpected error occurred while presenting the calibration report.",
                                     exWrite);
            }
            mainForm.wbRptView.Navigate(new Uri(htmlTempFile));
        }

        /// <summary>
        /// Same flow as the gas certificate. If the certificate has no serial number, the user is
        /// asked for one first, and the answer is stored in cert before rendering; Cancel stores an
        /// empty string.
        /// </summary>
        public void DisplaySmokeCertificate(SmokeCalibCert cert)
        {
            StringBuilder sb = new StringBuilder("");

            if (cert == null)
            {
                return;
            }

            if (cert.serialNo.Length == 0)
            {
                cert.serialNo = Interaction.InputBox("Enter smoke meter's serial number", "Enter serial no", "", 0, 0);
            }

            if (CGasMeter.PrintSmokeCalibrationCertificate(ref sb, ref cert) != GasCode.GAS_CODE_OK || sb.Length == 0)
            {
                Misc.MsgBox("Could not generate calibration certificate report.", MsgBoxStyle.Exclamation);
                return;
            }

            String reportText = sb.ToString();

            try
            {
                File.WriteAllText(htmlTempFile, reportText, Encoding.UTF8);
            }
            catch (Exception exWrite)
            {
                Misc.DisplayErrorMsg("Unexpected error occurred while presenting the smoke calibration report.",
                                     exWrite);
            }
            mainForm.wbRptView.Navigate(new Uri(htmlTempFile));
        }

        public void DisplayGasSeries()
        {
        }

        /// <summary>
        /// Read current print settings from the registry and remember them.
        /// </summary>
        private void IePrintSettingsPreserve()
        {
            // Cleared first, so that a failed read leaves Modify and Restore disabled.
            iePrintReg_IsLoaded = false;

            RegistryKey regKey;
            String regpath = PageReport.REG_BASE_IEPRINT;

            // Defaults for any value that is absent: orientation "2" and 2, empty background,
            // header and footer, and shrink-to-fit "no".
            iePrintReg_Orientation = "2";
            iePrintReg_PageOrientation = 2;
            iePrintReg_PrintBackground = "";
            iePrintReg_Header = "";
            iePrintReg_Footer = "";
            iePrintReg_Shrink_To_Fit = "no";

            try
            {
                // CreateSubKey opens the key under HKEY_CURRENT_USER, creating it if needed. If
                // this fails, the snapshot stays unloaded.
                regKey = Registry.CurrentUser.CreateSubKey(regpath);

            }
            catch (Exception)
            {
                return;
            }

            try
            {
                regKey.OpenSubKey(regpath, false);
            }
            catch (Exception)
            {
                return;
            }

            String val;

            try
            {
                // A value stored with a different registry type makes the cast throw. That value
                // then keeps its default.
                val = (String)regKey.GetValue("Print_Background");
            }
            catch (Exception)
            {
                val = null;
            }

            if (val != null)
            {
                iePrintReg_PrintBackground = val;
            }

            try
            {
                val = (String)regKey.GetValue("header");
            }
            catch (Exception)
            {
                val = null;
            }

            if (val != null)
            {
                iePrintReg_Header = val;
            }

            try
            {
                val = (String)regKey.GetValue("footer");
            }
            catch (Exception)
            {
                val = null;
            }

            if (val != null)
            {
                iePrintReg_Footer = val;
            }

            try
            {
                val = (String)regKey.GetValue("orientation");
            }
            catch (Exception)
            {
                val = null;
            }

            if (val != null)
            {
                iePrintReg_Orientation = val;
            }

            int val1;

            try
            {
                // A missing PageOrientation yields 0, which is stored as it is. A value that is
                // not an integer makes the cast throw and keeps the default 2.
                val1 = (int)regKey.GetValue("PageOrientation", 0);
                iePrintReg_PageOrientation = val1;
            }
            catch (Exception)
            {
                val1 = 0;
            }

            try
            {
                regKey.Close();
            }
            catch (Exception)
            {
            }

            try
            {
                val = (String)regKey.GetValue("Shrink_To_Fit", "no");
            }
            catch (Exception)
            {
                val = null;
            }

            if (val != null)
            {
                iePrintReg_Shrink_To_Fit = val;
            }

            try
            {
                regKey.Close();
            }
            catch (Exception)
            {
                // do nothing
            }

            // Reached only after the key was opened, so the snapshot is now usable by Modify and
            // Restore.
            iePrintReg_IsLoaded = true;
        }

        /// <summary>
        /// Register settings for landscape orientation printing without headers and footers.
        /// </summary>
        private void IePrintSettingsModify()
        {
            // Without a snapshot nothing is written, so anything changed here can later be put
            // back by Restore.
            if (!iePrintReg_IsLoaded)
            {
                return;
            }

            String regpath = PageReport.REG_BASE_IEPRINT;

            try
            {
                RegistryKey regKey = Registry.CurrentUser.CreateSubKey(regpath);

                regKey.OpenSubKey(regpath, true);
                // Fixed values for report printing. Orientation is written both as the string
                // value orientation and as the integer value PageOrientation.
                regKey.SetValue("Print_Background", "yes");
                regKey.SetValue("header", "");
                regKey.SetValue("footer", "&bPage &p of &P");
                regKey.SetValue("PageOrientation", 2);
                regKey.SetValue("orientation", "2");
                regKey.SetValue("Shrink_To_Fit", "yes");
                regKey.Close();
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Restore print settings in the registry to previously stored values.
        /// </summary>
        private void IePrintSettingsRestore()
        {
            // If no previous back-up exists then do not restore.
            if (!iePrintReg_IsLoaded)
            {
                return;
            }
            if (!iePrintReg_IsLoaded)
            {
                return;
            }

            String regpath = PageReport.REG_BASE_IEPRINT;

            try
            {
                // Writes each snapshot value back. Strings are stored as strings, and the
                // orientation integer is stored as a DWORD by SetValue's default kind.
                RegistryKey regKey = Registry.CurrentUser.CreateSubKey(regpath);

                regKey.OpenSubKey(regpath, true);
                regKey.SetValue("Print_Background", iePrintReg_PrintBackground);
                regKey.SetValue("header", iePrintReg_Header);
                regKey.SetValue("footer", iePrintReg_Footer);
                regKey.SetValue("PageOrientation", iePrintReg_PageOrientation);
                regKey.SetValue("orientation", iePrintReg_Orientation);
                regKey.SetValue("Shrink_To_Fit", iePrintReg_Shrink_To_Fit);
                regKey.Close();
            }
            catch (Exception)
            {
                // Do nothing.
            }
        }

        /// <summary>
        /// Plain property holder for a vehicle: make, model, VRM, VIN, class, first registration
        /// date and fuel type, all strings. Root nests it.
        /// </summary>
        public class Vehicle
        {
            public string make
            {
                get;
                set;
            }

            public string model
            {
                get;
                set;
            }

            public string vrm
            {
                get;
                set;
            }

            public string vin
            {
                get;
                set;
            }

            public string vehicleClass
            {
                get;
                set;
            }

            public string firstRegistrationDate
            {
                get;
                set;
            }

            public string fuelType
            {
                get;
                set;
            }
        }

        /// <summary>
        /// Root myTest class.
        /// </summary>
        public class Root
        {
            /// <summary>
            /// Root pairs the siteNumber and testNumber strings with a Vehicle and a workOrderState
            /// string.
            /// </summary>
            public string siteNumber
            {
                get;
                set;
            }

            public string testNumber
            {
                get;
                set;
            }

            public Vehicle vehicle
            {
                get;
                set;
            }

            public string workOrderState
            {
                get;
                set;
            }
        }

        //---------------------------------------------------------------------

        public class sparkTestResult
        {
            /// <summary>
            /// Fast-idle and natural-idle results for one spark-ignition test. Each measured float
            /// sits next to its limit floats and a string result, and the RPM and lambda entries
            /// carry min and max limits. emissionsTestResult and emissionTestResultCAT both use
            /// this class.
            /// </summary>
            public string testType
            {
                get;
                set;
            }

            public float fastIdleMinRPMLimit
            {
                get;
                set;
            }

            public float fastIdleMaxRPMLimit
            {
                get;
                set;
            }

            public float fastIdleMaxCOLimit
            {
                get;
                set;
            }

            public float fastIdleCOValue
            {
                get;
                set;
            }

            public string fastIdleCOTestResult
            {
                get;
                set;
            }

            public float fastIdleMaxHCLimit
            {
                get;
                set;
            }

            public float fastIdleHCValue
            {
                get;
                set;
            }

            public string fastIdleHCTestResult
            {
                get;
                set;
            }

            public float fastIdleMinLambdaLimit
            {
                get;
                set;
            }

            public float fastIdleMaxLambdaLimit
            {
                get;
                set;
            }

            public float fastIdleLambdaValue
            {
                get;
                set;
            }

            public string fastIdleLambdaTestResult
            {
                get;
                set;
            }

            public float naturalIdleMinRPMLimit
            {
                get;
                set;
            }

            public float naturalIdleMaxRPMLimit
            {
                get;
                set;
            }

            public float naturalIdleMaxCOLimit
            {
                get;
                set;
            }

            public float naturalIdleCOValue
            {
                get;
                set;
            }

            public string naturalIdleCOTestResult
            {
                get;
                set;
            }
        }

        //--------------------------------------------------------------------

        public class sparkTestResultNonCAT
        {
            /// <summary>
            /// Natural-idle CO and HC only, each with a max limit, a value and a string result.
            /// </summary>
            public string testType
            {
                get;
                set;
            }

            public float naturalIdleMaxCOLimit
            {
                get;
                set;
            }

            public float naturalIdleCOValue
            {
                get;
                set;
            }

            public string naturalIdleCOTestResult
            {
                get;
                set;
            }

            public float naturalIdleMaxHCLimit
            {
                get;
                set;
            }

            public float naturalIdleHCValue
            {
                get;
                set;
            }

            public string naturalIdleHCTestResult
            {
                get;
                set;
            }
        }

        //--------------------------------------------------------------------

        public class compressionTestResultTurbo
        {
            /// <summary>
            /// Every field here is a string, including the limit and the six fas values, unlike the
            /// float fields of the spark result classes.
            /// </summary>
            public string testType
            {
                get;
                set;
            }

            public string opacityMaxLimit
            {
                get;
                set;
            }

            public string fas1Value
            {
                get;
                set;
            }

            public string fas2Value
            {
                get;
                set;
            }

            public string fas3Value
            {
                get;
                set;
            }

            public string fas4Value
            {
                get;
                set;
            }

            public string fas5Value
            {
                get;
                set;
            }

            public string fas6Value
            {
                get;
                set;
            }

            public string meanValue
            {
                get;
                set;
            }

            public string zeroDrift
            {
                get;
                set;
            }

            public string correctedValue
            {
                get;
                set;
            }

            public string testResult
            {
                get;
                set;
            }
        }

        //-------------------------------------------------------------------

        public class compressionTestResultFastPass
        {
            /// <summary>
            /// Same shape as the turbo result, but with a single fas value.
            /// </summary>
            public string testType
            {
                get;
                set;
            }

            public string opacityMaxLimit
            {
                get;
                set;
            }

            public string fas1Value
            {
                get;
                set;
            }

            public string meanValue
            {
                get;
                set;
            }

            public string zeroDrift
            {
                get;
                set;
            }

            public string correctedValue
            {
                get;
                set;
            }

            public string testResult
            {
                get;
                set;
            }
        }

        //-------------------------------------------------------------------

        public class emissionsTestResult
        {
            /// <summary>
            /// Envelope shape shared by the result types: fuel type, start time, limits applied and
            /// overall result as strings, around one nested result object.
            /// </summary>
            public string vehicleFuelType
            {
                get;
                set;
            }

            public string startDateTime
            {
                get;
                set;
            }

            public sparkTestResult sparkTestResult
            {
                get;
                set;
            }

            public string limitsApplied
            {
                get;
                set;
            }

            public string overallTestResult
            {
                get;
                set;
            }
        }

        //-------------------------------------------------------------------

        public class emissionTestResultCAT
        {
            public string vehicleFuelType
            {
                get;
                set;
            }

            public string startDateTime
            {
                get;
                set;
            }

            /// <summary>
            /// Only the CAT envelope carries an engine temperature minimum limit and its string
            /// result.
            /// </summary>
            public float engineTempMinLimit
            {
                get;
                set;
            }

            public string engineTempTestResult
            {
                get;
                set;
            }

            public sparkTestResult sparkTestResult
            {
                get;
                set;
            }

            public string limitsApplied
            {
                get;
                set;
            }

            public string overallTestResult
            {
                get;
                set;
            }
        }

        //-------------------------------------------------------------------

        public class emissionTestResultNonCAT
        {
            public string vehicleFuelType
            {
                get;
                set;
            }

            public string startDateTime
            {
                get;
                set;
            }

            public sparkTestResultNonCAT sparkTestResultNonCAT
            {
                get;
                set;
            }

            public string limitsApplied
            {
                get;
                set;
            }

            public string overallTestResult
            {
                get;
                set;
            }
        }

        //-------------------------------------------------------------------

        public class emissionTestResultTurbo
        {
            public string vehicleFuelType
            {
                get;
                set;
            }

            public string startDateTime
            {
                get;
                set;
            }

            public compressionTestResultTurbo compressionTestResultTurbo
            {
                get;
                set;
            }

            public string limitsApplied
            {
                get;
                set;
            }

            public string overallTestResult
            {
                get;
                set;
            }
        }

        //-------------------------------------------------------------------

        public class emissionTestResultFastPass
        {
            public string vehicleFuelType
            {
                get;
                set;
            }

            public string startDateTime
            {
                get;
                set;
            }

            public compressionTestResultFastPass compressionTestResultFastPass
            {
                get;
                set;
            }

            public string limitsApplied
            {
                get;
                set;
            }

            public string overallTestResult
            {
                get;
                set;
            }
        }

        //-------------------------------------------------------------------

        /// <summary>
        /// ROOT BET class.
        /// </summary>
        public class RootBET
        {
            /// <summary>
            /// Each Root class pairs siteNumber and testNumber with one result envelope. RootBET
            /// uses emissionsTestResult, which holds the full sparkTestResult.
            /// </summary>
            public string siteNumber
            {
                get;
                set;
            }

            public string testNumber
            {
                get;
                set;
            }

            public emissionsTestResult emissionTestResult
            {
                get;
                set;
            }
        }

        //-------------------------------------------------------------------

        /// <summary>
        /// ROOT CAT class.
        /// </summary>
        public class RootCAT
        {
            /// <summary>
            /// Wraps the CAT envelope, which adds the engine temperature fields to the spark
            /// result.
            /// </summary>
            public string siteNumber
            {
                get;
                set;
            }

            public string testNumber
            {
                get;
                set;
            }

            public emissionTestResultCAT emissionTestResultCAT
            {
                get;
                set;
            }
        }

        //-------------------------------------------------------------------

        /// <summary>
        /// ROOT Non CAT class.
        /// </summary>
        public class RootNonCAT
        {
            /// <summary>
            /// Wraps the non-CAT envelope, whose nested result covers natural idle only.
            /// </summary>
            public string siteNumber
            {
                get;
                set;
            }

            public string testNumber
            {
                get;
                set;
            }

            public emissionTestResultNonCAT emissionTestResultNonCAT
            {
                get;
                set;
            }
        }

        //-------------------------------------------------------------------

        /// <summary>
        /// ROOT Turbo class.
        /// </summary>
        public class RootTurbo
        {
            /// <summary>
            /// Wraps the turbo envelope, which holds the six-value compression result.
            /// </summary>
            public string siteNumber
            {
                get;
                set;
            }

            public string testNumber
            {
                get;
                set;
            }

            public emissionTestResultTurbo emissionTestResultTurbo
            {
                get;
                set;
            }
        }

        //-------------------------------------------------------------------

        /// <summary>
        /// ROOT Fast Pass class.
        /// </summary>
        public class RootFastPass
        {
            /// <summary>
            /// Wraps the fast-pass envelope, which holds the single-value compression result.
            /// </summary>
            public string siteNumber
            {
                get;
                set;
            }

            public string testNumber
            {
                get;
                set;
            }

            public emissionTestResultFastPass emissionTestResultFastPass
            {
                get;
                set;
            }
        }

        /// <summary>
        /// Second level panel for gas Graph
        /// </summary>
        private ZedGraph.ZedGraphControl zgRptGasBar;

        /// <summary>
        /// Second level panel for Smoke long formah graph
        /// </summary>
        private ZedGraph.ZedGraphControl zgRptSmokeCurve;

        /// <summary>
        /// Starts true, so the first graph error of a report is shown.
        /// </summary>
        private bool showGraphSaveErrMsg = true;

        private string siteNumber;
        private string testNumber;
        private string workOrderState;
        
        /// <summary>
        /// Working fields of ConnectWithMTS: the name of the changed field and the normalised VRM.
        /// </summary>
        private string fieldchanged;
        private string inputvalue;
    }
}
