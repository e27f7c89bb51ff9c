/*
 * Builds the session at startup by loading settings, locating the data folder from the settings
 * file path, opening the test, examiner and vehicle databases there, creating one page object per
 * tab and starting the MOT servers. Navigation always goes through UIShowPage: it asks the active
 * page to close, selects the new tab, then runs the new page's init, resize and show hooks in that
 * order. The side bar and home strip are UIButtonBars painted and hit-tested on picture boxes;
 * side bar clicks go to the active page's button handlers, home icon clicks to a target tab. Pages
 * reach the shared objects through the accessor methods.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using AutoGasLib;
using EmissionsDb;
using GasLibVb;

namespace AutoGasApp
{
    /// <summary>
    /// Main window. Each page of the program is a TabPage of tabsMain driven by a MainPage object;
    /// UIShowPage switches between them. The side bar on the right and the home page's icon strip
    /// are drawn by AutoGasLib's UIButtonBar.
    /// </summary>
    public partial class frmMainNew : Form
    {
        // Session objects shared by the pages
        private CGlobal globalMod;
        /// <summary>
        /// Loaded once in the constructor; UIShowPage reads isGasAnalyser from it and
        /// UpdateMotServer reads the serial port settings.
        /// </summary>
        private GasSettings settings;
        /// <summary>
        /// ExportDB and ImportDB replace this object, so callers should fetch it through
        /// getDatabase when needed rather than keep an old reference.
        /// </summary>
        public CGasDB gasDb;
        private ExaminerDb examiners;
        private EmissionsDatabase emissionDb;
        private MotGasServer motGasServer;
        private MotSmokeServer motSmokeServer;

        /// <summary>
        /// Folder of the settings file including its trailing separator, so file names can be
        /// appended directly.
        /// </summary>
        private string dataDir;
        /// <summary>
        /// Fixed path of the live test database; export moves the file away and import overwrites
        /// it.
        /// </summary>
        private string gasDbFile;

        /// <summary>
        /// MTS connection process started by the report page; the report page kills it.
        /// </summary>
        public System.Diagnostics.Process pubsub;
        /// <summary>
        /// Cleared by the report page while an MTS connection runs that the user chose to keep.
        /// </summary>
        public bool closeAllowed;

        // Pages
        private PageHome homePage;
        private PageConnection connectionPage;
        private PageInitialising initialisingPage;
        private PageNewTest newTestPage;
        private PageReport reportPage;
        private PageIndex indexPage;
        private PageOptions optionsPage;
        private PageAbout aboutPage;
        /// <summary>
        /// The page that runs a test, shown on pageTestProc.
        /// </summary>
        public MainPage testProcPage;

        /// <summary>
        /// Null until the first UIShowPage and for any tab without a page object; the handlers
        /// below check it before forwarding.
        /// </summary>
        private MainPage activePage;

        // Side bar and home icon strip
        private UIButtonBar sideBar;
        /// <summary>
        /// All start hidden; a page chooses its buttons through UISetupSideBar, and UIShowPage
        /// alone manages Home.
        /// </summary>
        private UIButton sbHome, sbNext, sbBack, sbPrint, sbPageSetup, sbReports, sbCancel, sbMTSSub, sbMTSPub, sbEngineSpeed;
        private UIButtonBar homeBar;
        /// <summary>
        /// Maps each home icon to the tab it opens, so homeBar_onClick needs no branch per button.
        /// </summary>
        private Dictionary<UIButton, TabPage> homeTargets;

        public frmMainNew()
        {
            // Must run first: the pages and button bars below are bound to designer controls such
            // as pageHome and pbSideBar.
            InitializeComponent();

            // Closing is allowed until the report page clears this flag, and no MTS process exists
            // yet.
            closeAllowed = true;
            pubsub = null;

            // Settings, as the other forms load them
            settings = new GasSettings(true);
            settings.LoadSettings();

            globalMod = new CGlobal(this);

            // The databases live beside config.dat
            string settingsFile = settings.GetSettingsFilePath();
            // For a settings path Data\config.dat the last separator is at index 4, and the +1
            // keeps it, giving Data\; with no separator the index is -1 and the result is "", so
            // the files resolve against the working folder.
            dataDir = settingsFile.Substring(0, settingsFile.LastIndexOfAny(new char[] { '\\', '/' }) + 1);

            gasDbFile = dataDir + "GasTests.db";
            gasDb = new CGasDB(gasDbFile);

            examiners = new ExaminerDb();
            examiners.Load(dataDir + "Examiners.dat");

            // The vehicle database ships in the program folder and is copied on first run
            string emissionDbFile = dataDir + "EmissionDb.dat";
            emissionDb = new EmissionsDatabase();
            try
            {
                // Copies only when the data folder lacks the file, so an existing copy is not
                // replaced; a copy failure is reported and startup carries on.
                if (!File.Exists(emissionDbFile) && File.Exists(Misc.ApplicationRootPath() + "EmissionDb.dat"))
                {
                    File.Copy(Misc.ApplicationRootPath() + "EmissionDb.dat", emissionDbFile);
                }
            }
            catch (Exception ex)
            {
                Misc.DisplayErrorMsg("Installation file error:", ex);
            }
            // Loaded only if a file is present now; otherwise emissionDb stays as constructed and
            // is still handed out by getEmissionDb.
            if (File.Exists(emissionDbFile))
            {
                emissionDb.Load(emissionDbFile);
            }

            // Pages
            homePage = new PageHome("Home", this, pageHome);
            connectionPage = new PageConnection("Connection", this, pageConnection);
            initialisingPage = new PageInitialising("Device Status", this, pageInitialising);
            newTestPage = new PageNewTest("New Test", this, pageTestNew);
            reportPage = new PageReport("Test Report", this, pageReport);
            indexPage = new PageIndex("Test Reports", this, pageIndex);
            optionsPage = new PageOptions("Options", this, pageOptions);
            aboutPage = new PageAbout("About", this, pageAbout);
            // Held as MainPage in a public field so other pages can reach the test procedure page.
            testProcPage = new PageTestProc("Test Procedure", this, pageTestProc);

            UICreateSideBar();
            UICreateHomeIcons();
            // With the headers hidden, a tab can only be reached by code, that is through
            // UIShowPage.
            UITabsHideButton(tabsMain);

            // Starts the MOT servers from the settings just loaded.
            UpdateMotServer();
        }

        #region Form events

        private void frmMainNew_Load(object sender, EventArgs e)
        {
            // The first page switch is made here, after the constructor has built the side bar
            // that UIShowPage refreshes.
            UIShowHome();
        }

        /// <summary>
        /// The active page may refuse to close (a test in progress, a running MTS connection).
        /// </summary>
        private void frmMainNew_FormClosing(object sender, FormClosingEventArgs e)
        {
            if (activePage != null)
            {
                // Same check UIShowPage makes before switching; closeAllowed is consulted only
                // when the page agrees.
                if (!activePage.onPageClose(false))
                {
                    e.Cancel = true;
                    return;
                }
            }
            // Checked after the page, so the close is still blocked while the report page keeps
            // this flag false.
            if (!closeAllowed)
            {
                e.Cancel = true;
            }
        }

        private void frmMainNew_FormClosed(object sender, FormClosedEventArgs e)
        {
            // Teardown runs device, MOT servers, examiner list, then the test database, each
            // skipped when its object is missing.
            if (globalMod != null && globalMod.IsDeviceConnected())
            {
                globalMod.Disconnect();
            }
            CloseMotServers();
            if (examiners != null)
            {
                examiners.Refresh();
            }
            if (gasDb != null)
            {
                gasDb.Close();
            }
        }

        private void tabsMain_SizeChanged(object sender, EventArgs e)
        {
            if (activePage != null)
            {
                // Lets the shown page re-lay its controls to the new tab size.
                activePage.onPageResize();
            }
        }

        #endregion

        #region Accessors

        public CGlobal getGlobalModule()
        {
            return globalMod;
        }

        public GasSettings getSettings()
        {
            return settings;
        }

        public CGasDB getDatabase()
        {
            return gasDb;
        }

        public EmissionsDatabase getEmissionDb()
        {
            return emissionDb;
        }

        public ExaminerDb getExaminers()
        {
            return examiners;
        }

        public CGasMeter getMeter()
        {
            // The meters and current test live on the global module; with no module these return
            // null.
            return (globalMod != null ? globalMod.gGasMeter : null);
        }

        public CGasMeter getMeter2()
        {
            return (globalMod != null ? globalMod.gGasMeter2 : null);
        }

        public GasTestType getTest()
        {
            return (globalMod != null ? globalMod.gGasTest : null);
        }

        public MotSmokeServer getSmokeServer()
        {
            return motSmokeServer;
        }

        public MotGasServer getGasServer()
        {
            return motGasServer;
        }

        /// <summary>
        /// Manufacturer's plate smoke limit of a test, or its print-out message when it has none.
        /// The test database does not store these, so they are known only for the current test
        /// object of this session; any other test gives "".
        /// </summary>
        public string GetMfgPlateVal(int testNo)
        {
            GasTestType test = getTest();
            if (test == null || test.TestNumber != testNo)
                return "";
            // A positive limit is returned as its text; zero or a negative value falls through to
            // the print-out message, and a null message gives "".
            if (test.Vehicle.mfgPlateSmokeLimit > 0)
                return test.Vehicle.mfgPlateSmokeLimit.ToString();
            return (test.Vehicle.mfgPlatePrintOut != null ? test.Vehicle.mfgPlatePrintOut : "");
        }

        public void setStatus(string s)
        {
            tsslStatus.Text = s;
            // Repaints the strip immediately, so the text shows even while the caller keeps the UI
            // thread busy.
            stsMain.Refresh();
        }

        #endregion

        #region Page switching

        private MainPage FindPage(TabPage page)
        {
            // Linear search by tab; a tab with no page object yields null, which UIShowPage
            // handles by showing the bare application name.
            MainPage[] pages = new MainPage[] { homePage, connectionPage, initialisingPage, newTestPage, testProcPage,
                                                reportPage, indexPage, optionsPage, aboutPage };
            foreach (MainPage p in pages)
            {
                if (p != null && p.getTabPage() == page)
                    return p;
            }
            return null;
        }

        /// <summary>
        /// Closes the active page (which may refuse), selects the new page's tab, then initialises
        /// and shows it.
        /// </summary>
        public void UIShowPage(TabPage page)
        {
            if (page == null)
                return;

            // A refusal leaves everything as it was, same tab and same active page; choosing the
            // tab already shown still closes and re-initialises its page.
            if (activePage != null)
            {
                if (!activePage.onPageClose(false))
                    return;
            }

            MainPage newPage = FindPage(page);
            activePage = newPage;
            tabsMain.SelectedTab = page;

            // Home stays on the side bar everywhere but the home page
            sbHome.Visible = (page != pageHome);
            if (page == pageHome)
            {
                // The picture follows the kind of device last chosen
                pbHomDevice.BackgroundImage = (settings.isGasAnalyser ? Properties.Resources.UK_Gas_Analyser2 : Properties.Resources.Smoke_meter);
            }

            if (newPage != null)
            {
                this.Text = Config.GetApplicationName() + " - " + newPage.getTitle();
                // Init, resize, show run in this order, so a page sets up its controls, lays them
                // out to the tab, then reacts to being shown.
                newPage.onPageInit();
                newPage.onPageResize();
                newPage.onPageShow();
            }
            else
            {
                this.Text = Config.GetApplicationName();
            }
            // Clears any status left by the previous page, then repaints the bar to show the
            // buttons the new page's hooks chose.
            setStatus("");
            RefreshSideBar();
        }

        public void UIShowHome()
        {
            UIShowPage(pageHome);
        }

        public void closeActivePage()
        {
            UIShowHome();
        }

        /// <summary>
        /// Opens test record id of the test database on the report page.
        /// </summary>
        public void ShowReport(int id, bool loadFullRecord)
        {
            if (gasDb == null || globalMod == null)
                return;

            // The record is read into a fresh object and becomes the session's current test, which
            // the report page and GetMfgPlateVal then read.
            GasTestType test = new GasTestType();
            // A result below 1 counts as a failed read, and the current test is left unchanged.
            if (gasDb.ReadRecord(ref test, id, loadFullRecord) < 1)
            {
                Misc.DisplayErrorMsg("Error reading test record# " + id.ToString());
                return;
            }
            globalMod.gGasTest = test;

            UIShowPage(pageReport);
            // GenerateReport runs only if the switch took place; if the previous page refused to
            // close, activePage is still that page.
            if (activePage == reportPage)
            {
                reportPage.GenerateReport();
            }
        }

        /// <summary>
        /// Hides the tab headers of a tab control; its pages are then chosen by code only.
        /// </summary>
        public void UITabsHideButton(TabControl t)
        {
            // Flat buttons with a fixed item size of zero width and one pixel height leave no
            // visible headers; Fixed size mode makes every tab use ItemSize.
            t.Appearance = TabAppearance.FlatButtons;
            t.ItemSize = new Size(0, 1);
            t.SizeMode = TabSizeMode.Fixed;
        }

        #endregion

        #region Side bar

        private static Bitmap IconOf(Image img)
        {
            // Copies the resource into a new bitmap; a missing resource gives a blank 64×64
            // bitmap, so UIButton always receives an image.
            return (img != null ? new Bitmap(img) : new Bitmap(64, 64));
        }

        private UIButton NewSideButton(Image img, string text)
        {
            // Each button is created hidden, at 0,0, as an 80-pixel square, and added to the bar
            // in the order of these calls.
            UIButton btn = new UIButton(IconOf(img), 0, 0, 80, 80);
            btn.Text = text;
            btn.Visible = false;
            btn.onClickEvent += sideBar_onClick;
            sideBar.items.Add(btn);
            return btn;
        }

        private void UICreateSideBar()
        {
            sideBar = new UIButtonBar(pbSideBar, Orientation.Vertical, ContentAlignment.TopCenter);
            sbHome = NewSideButton(Properties.Resources.four_five_gas_opacity_header_48, "Home");
            sbNext = NewSideButton(Properties.Resources.Arrow, "Next");
            sbBack = NewSideButton(Properties.Resources.Arrow_Flip, "Back");
            sbPrint = NewSideButton(Properties.Resources.Refresh, "Print");
            sbPageSetup = NewSideButton(Properties.Resources.Refresh, "Page Setup");
            sbReports = NewSideButton(Properties.Resources.Refresh, "Reports");
            sbCancel = NewSideButton(Properties.Resources.Refresh, "Cancel");
            sbMTSSub = NewSideButton(Properties.Resources.Arrow_Straight, "MTS Submit");
            sbMTSPub = NewSideButton(Properties.Resources.Arrow_Straight, "MTS Publish");
            sbEngineSpeed = NewSideButton(Properties.Resources.Refresh, "Engine Speed");
        }

        /// <summary>
        /// Chooses which side bar buttons the page offers. Home is managed by UIShowPage.
        /// </summary>
        public void UISetupSideBar(bool next, bool back, bool print, bool pageSetup, bool reports, bool cancel,
                                   bool mtsSub, bool mtsPub, bool engineSpeed)
        {
            // Every button is reset to enabled here, so a page's earlier UIEnableSideBar choices
            // do not carry over; pages call UIEnableSideBar after this, not before.
            sbNext.Visible = next;
            sbBack.Visible = back;
            sbPrint.Visible = print;
            sbPageSetup.Visible = pageSetup;
            sbReports.Visible = reports;
            sbCancel.Visible = cancel;
            sbMTSSub.Visible = mtsSub;
            sbMTSPub.Visible = mtsPub;
            sbEngineSpeed.Visible = engineSpeed;
            sbNext.Enabled = true;
            sbBack.Enabled = true;
            sbPrint.Enabled = true;
            sbPageSetup.Enabled = true;
            sbReports.Enabled = true;
            sbCancel.Enabled = true;
            sbMTSSub.Enabled = true;
            sbMTSPub.Enabled = true;
            sbEngineSpeed.Enabled = true;
            RefreshSideBar();
        }

        /// <summary>
        /// Enables or disables the report page's buttons: print, page setup, MTS submit, reports.
        /// </summary>
        public void UIEnableSideBar(bool print, bool pageSetup, bool mtsSub, bool reports)
        {
            sbPrint.Enabled = print;
            sbPageSetup.Enabled = pageSetup;
            sbMTSSub.Enabled = mtsSub;
            sbReports.Enabled = reports;
            RefreshSideBar();
        }

        public void UISideBarVisible_Next(bool v)
        {
            sbNext.Visible = v;
            RefreshSideBar();
        }

        public void UISideBarVisible_Back(bool v)
        {
            sbBack.Visible = v;
            RefreshSideBar();
        }

        private void RefreshSideBar()
        {
            // Guards calls that can arrive before UICreateSideBar, such as a resize raised while
            // InitializeComponent lays out the form.
            if (sideBar == null)
                return;
            sideBar.Refresh();
            // The bar recalculates its buttons, then the picture box is invalidated so
            // pbSideBar_Paint draws them.
            pbSideBar.Invalidate();
        }

        private void sideBar_onClick(int x, int y, UIButton reference)
        {
            MainPage page = activePage;
            // Home works even with no active page: the page first gets onButtonHome, then
            // UIShowHome, whose close check may still keep the page.
            if (reference == sbHome)
            {
                if (page != null)
                    page.onButtonHome();
                UIShowHome();
                return;
            }
            // Every other button is dropped when no page is active.
            if (page == null)
                return;
            if (reference == sbNext) page.onButtonNext();
            else if (reference == sbBack) page.onButtonPrev();
            else if (reference == sbPrint) page.onButtonPrint();
            else if (reference == sbPageSetup) page.onButtonPageSetup();
            else if (reference == sbReports) page.onButtonReports();
            else if (reference == sbCancel) page.onButtonCancel();
            else if (reference == sbMTSSub) page.onButtonMTSSub();
            else if (reference == sbMTSPub) page.onButtonMTSPub();
            else if (reference == sbEngineSpeed) page.onButtonEngineSpeed();
        }

        private void pbSideBar_Paint(object sender, PaintEventArgs e)
        {
            // The bar draws itself onto the picture box and turns clicks into onClickEvent calls
            // on the hit button.
            if (sideBar != null)
                sideBar.Paint(e);
        }

        private void pbSideBar_MouseClick(object sender, MouseEventArgs e)
        {
            if (sideBar != null)
                sideBar.ProcessClick(e);
        }

        private void pbSideBar_Resize(object sender, EventArgs e)
        {
            RefreshSideBar();
        }

        #endregion

        #region Home icons

        private void AddHomeIcon(Image img, string text, TabPage target)
        {
            // Home icons are 70-pixel squares and stay visible, unlike the side bar buttons; each
            // is registered with the tab it opens.
            UIButton btn = new UIButton(IconOf(img), 0, 0, 70, 70);
            btn.Text = text;
            btn.onClickEvent += homeBar_onClick;
            homeBar.items.Add(btn);
            homeTargets[btn] = target;
        }

        private void UICreateHomeIcons()
        {
            homeBar = new UIButtonBar(pbHomIcons, Orientation.Horizontal, ContentAlignment.MiddleCenter);
            homeTargets = new Dictionary<UIButton, TabPage>();
            AddHomeIcon(Properties.Resources.WiFi_icon1, "Connect", pageConnection);
            AddHomeIcon(Properties.Resources.four_five_gas_opacity_header_48, "New Test", pageTestNew);
            AddHomeIcon(Properties.Resources.Refresh, "Reports", pageIndex);
            AddHomeIcon(Properties.Resources.UK_Gas_Analyser2, "Device", pageInitialising);
            AddHomeIcon(Properties.Resources.RS232_cable_Straight, "Options", pageOptions);
            AddHomeIcon(Properties.Resources.Smoke_meter, "About", pageAbout);
            // One layout pass after all icons are added.
            homeBar.Refresh();
        }

        private void homeBar_onClick(int x, int y, UIButton reference)
        {
            TabPage target;
            // A click reaching a button not in the map is ignored.
            if (homeTargets.TryGetValue(reference, out target))
            {
                UIShowPage(target);
            }
        }

        private void pbHomIcons_Paint(object sender, PaintEventArgs e)
        {
            if (homeBar != null)
                homeBar.Paint(e);
        }

        private void pbHomIcons_MouseClick(object sender, MouseEventArgs e)
        {
            if (homeBar != null)
                homeBar.ProcessClick(e);
        }

        private void pbHomIcons_Resize(object sender, EventArgs e)
        {
            // Skipped while the strip has not been built yet.
            if (homeBar != null)
            {
                homeBar.Refresh();
                pbHomIcons.Invalidate();
            }
        }

        #endregion

        #region Test database export / import

        /// <summary>
        /// Moves the test database out to a file the user chooses and starts an empty one; the
        /// exported file can be imported again.
        /// </summary>
        public void ExportDB()
        {
            SaveFileDialog1.Filter = "Test Database (*.db)|*.db|All Files|*.*";
            // The default name carries the current date as year-month-day digits.
            SaveFileDialog1.FileName = "GasTests_" + DateTime.Now.ToString("yyyyMMdd") + ".db";
            if (SaveFileDialog1.ShowDialog() != DialogResult.OK)
                return;

            string target = SaveFileDialog1.FileName;
            // Closed first, so copy and delete act on a file the session no longer holds open.
            if (gasDb != null)
                gasDb.Close();
            try
            {
                // Copy with overwrite, then delete; if either step throws, the rest of the try
                // block is skipped, so the live file stays where it is when the copy fails.
                File.Copy(gasDbFile, target, true);
                File.Delete(gasDbFile);
                Misc.DisplayInfoMsg("The test database was exported to:\r\n" + target);
            }
            catch (Exception ex)
            {
                Misc.DisplayErrorMsg("Error exporting the test database.", ex);
            }
            // A new CGasDB is made at the fixed path whether or not the export worked, so gasDb
            // never stays on the closed object.
            gasDb = new CGasDB(gasDbFile);
        }

        /// <summary>
        /// Replaces the test database with a file the user chooses.
        /// </summary>
        public void ImportDB()
        {
            OpenFileDialog1.Filter = "Test Database (*.db)|*.db|All Files|*.*";
            OpenFileDialog1.FileName = "";
            if (OpenFileDialog1.ShowDialog() != DialogResult.OK)
                return;

            string source = OpenFileDialog1.FileName;
            if (gasDb != null)
                gasDb.Close();
            try
            {
                // Overwrites the live file; on failure the old file remains and is reopened below.
                File.Copy(source, gasDbFile, true);
            }
            catch (Exception ex)
            {
                Misc.DisplayErrorMsg("Error importing the test database.", ex);
            }
            // Reopened in every case; the record count is reported only when the new object
            // connects.
            gasDb = new CGasDB(gasDbFile);
            if (gasDb.IsDatabaseConnected)
            {
                Misc.DisplayInfoMsg("Imported " + gasDb.TotalRecords.ToString() + " test(s).");
            }
        }

        #endregion

        #region MOT interface

        private void CloseMotServers()
        {
            if (motGasServer != null)
            {
                // Each server is set to null after closing, so the getters return null and a
                // second call does nothing.
                motGasServer.Close();
                motGasServer = null;
            }
            if (motSmokeServer != null)
            {
                motSmokeServer.Close();
                motSmokeServer = null;
            }
        }

        /// <summary>
        /// (Re)starts the MOT gas and smoke servers on the serial ports the settings name.
        /// </summary>
        public void UpdateMotServer()
        {
            // Existing servers are closed first, so calling this again after a settings change
            // replaces them rather than adding more.
            CloseMotServers();

            // A server is created only when enabled with a port named; otherwise its getter
            // returns null.
            if (settings.VosaGasEnabled && !string.IsNullOrEmpty(settings.VosaGasPort))
            {
                motGasServer = new MotGasServer();
                motGasServer.Connect(settings.VosaGasPort);
            }
            if (settings.VosaSmokeEnabled && !string.IsNullOrEmpty(settings.VosaSmokePort))
            {
                motSmokeServer = new MotSmokeServer();
                motSmokeServer.Connect(settings.VosaSmokePort);
            }
        }

        #endregion
    }
}
