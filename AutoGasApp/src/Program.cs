using System;
using System.Threading;
using System.Windows.Forms;
using AutoGasLib;


namespace AutoGasApp
{
    /// <summary>
    /// Only one copy runs per application name, because the named mutex is held from start until
    /// the chosen form closes.
    /// </summary>
    static class Program
    {
        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        [STAThread]
        static void Main()
        {
            //Determines if a new instance should be created.
            bool createNew = true;

            //Get the mutex
            Mutex mutex = new Mutex(true, Config.GetApplicationName(), out createNew);

            //Determine application type
            AutoGasAppType appType = Config.getAutoGasAppType();

            //Check if already running.
            if (!createNew)
            {
                //Exit if already running.
                Misc.MsgBox(("AuoTest Emission Tester is already running."));

                //Release the mutex.
                mutex.Close();

                // This copy never owned the mutex, so closing it only drops the handle and leaves
                // the running copy's hold in place.
                return;
            }

            // Both calls must come before the first form is built, since
            // SetCompatibleTextRenderingDefault throws once any window exists.
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);

            Form appForm;

            // Any mode other than the five tools falls through to the main testing screen.
            switch (appType)
            {
                case AutoGasAppType.Calibrator:
                    appForm = new frmCalib(null, null);
                    break;
                case AutoGasAppType.FirmwareUpdator:
                    appForm = new frmFirmwareUpload(null, null, "2.05", false);
                    break;
                case AutoGasAppType.DatabaseUpdator:
                    appForm = new frmDatabaseUpdater(null, null, "19");
                    break;
                case AutoGasAppType.LicenserCodeGen:
                    appForm = new frmActivationCode();
                    break;
                case AutoGasAppType.RpmTestApp:
                    appForm = new frmRpmTest(null, null);
                    break;
                default:
                    appForm = new frmMainNew();
                    break;
            }

            appForm.ShowInTaskbar = true;
            appForm.StartPosition = FormStartPosition.CenterScreen;

            // Blocks until the form closes, so the mutex stays owned for the whole session and a
            // second launch sees createNew as false.
            Application.Run(appForm);

            //Release the mutex.
            mutex.Close();
        }

        static void testMotGasServer()
        {
            GasTestType testData = new GasTestType();
            byte[] buf = MotGasServer.ConvertTestToBytes(testData);

            MotGasServer gasServe = new MotGasServer();
            MotGasServer gasSend = new MotGasServer();

            gasServe.Connect("COM1");
            gasSend.Connect("COM41");

            Thread.Sleep(1000);

            gasServe.RequestCmd(MotGasCommand.SEND_STATUS);

            // Stays in a ten-second window, checking the clock every millisecond, before both
            // ports are closed.
            DateTime dt = System.DateTime.Now;
            dt = dt.AddSeconds(10);
            long endTicks = dt.Ticks;
            while (DateTime.Now.Ticks < endTicks)
                Thread.Sleep(1);

            gasServe.Close();
            gasSend.Close();


        }


        static void testMotSmokeServer()
        {

            MotSmokeServer smokeServer = new MotSmokeServer();
            smokeServer.Connect("COM41");

            Thread.Sleep(1000);

            if (smokeServer.CheckConnectivity())
            {
                smokeServer.ReadVehicleInfo("ABCD1234");
                smokeServer.ReadTestParam("ABCD1234");

                GasTestType testData = new GasTestType();
                testData.Vehicle.rego = "ABCD1234";
                smokeServer.SendTestData(testData);
            }

            smokeServer.Close();


            
        }


    }

    static class Constants
    {
        // RC values
        public const int RC_SUCCESS = 0;        // success
        /// <summary>
        /// Unlike a hard stop, this code lets the caller go on.
        /// </summary>
        public const int RC_FAILURE = -1;       // failure, but can continue
    }

    public enum CustomMsgBoxStyle
    {
        ALERT = 0,
        NORMAL,
        YESNO,
        YESNOCANCEL,
    }

    enum EngineType
    {
        None = 0,
        NonTurbo,
        Turbo,
    }

    public interface MainPage {

        void onPageInit();              // called when pages are initialized
        void onPageShow();              // called when pages are show
        /// <summary>
        /// The bool result reports whether the page agreed to close.
        /// </summary>
        bool onPageClose(bool forceClose);             // called when page is about to be closed

        void onPageResize();            // called when the display has been resized, to adjust the pages

        string getTitle();              // return page title

        TabPage getTabPage();           // return tabPage

        void onButtonNext();            // called when the Next button is triggered 
        void onButtonPrev();            // called when the Previous button is triggered 
        void onButtonCancel();          // called when the Cancel button is triggered 
        void onButtonHome();            // called when the Home button is triggered 
        void onButtonPrint();           // called when the Print button is triggered 
        void onButtonPageSetup();
        void onButtonReports();         // called when the Report button is triggered
        void onButtonMTSSub();
        void onButtonMTSPub();
        void onButtonEngineSpeed();     // called when the RPM sensor calibration is triggered

    }

    public enum PAGES
    {
        HOME = 0,
        WAITING,
        NEWTEST,
        TESTREPORT,
        CALIBRATION,
        REPORTSINDEX,
        GRAPH,

        /// <summary>
        /// COUNT equals the number of pages only while it stays last and the values run on from
        /// HOME = 0.
        /// </summary>
        COUNT,
    };



}
