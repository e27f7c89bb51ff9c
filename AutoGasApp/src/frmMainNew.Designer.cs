namespace AutoGasApp
{
    partial class frmMainNew
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.tabsMain = new System.Windows.Forms.TabControl();
            this.pbSideBar = new System.Windows.Forms.PictureBox();
            this.stsMain = new System.Windows.Forms.StatusStrip();
            this.pageHome = new System.Windows.Forms.TabPage();
            this.pageConnection = new System.Windows.Forms.TabPage();
            this.pageInitialising = new System.Windows.Forms.TabPage();
            this.pageTestNew = new System.Windows.Forms.TabPage();
            this.pageTestProc = new System.Windows.Forms.TabPage();
            this.pageReport = new System.Windows.Forms.TabPage();
            this.pageIndex = new System.Windows.Forms.TabPage();
            this.pageOptions = new System.Windows.Forms.TabPage();
            this.pageAbout = new System.Windows.Forms.TabPage();
            this.pbHomDevice = new System.Windows.Forms.PictureBox();
            this.pbHomIcons = new System.Windows.Forms.PictureBox();
            this.panConMain = new System.Windows.Forms.Panel();
            this.btnConGas = new System.Windows.Forms.Button();
            this.btnConSmoke = new System.Windows.Forms.Button();
            this.btnConCombo = new System.Windows.Forms.Button();
            this.rbConRS232 = new System.Windows.Forms.RadioButton();
            this.rbConWiFi = new System.Windows.Forms.RadioButton();
            this.rbConBoth = new System.Windows.Forms.RadioButton();
            this.label143 = new System.Windows.Forms.Label();
            this.cbConDevice = new System.Windows.Forms.ComboBox();
            this.label8 = new System.Windows.Forms.Label();
            this.cbConRS232 = new System.Windows.Forms.ComboBox();
            this.labelConBaud = new System.Windows.Forms.Label();
            this.cbConRS232Baud = new System.Windows.Forms.ComboBox();
            this.label34 = new System.Windows.Forms.Label();
            this.cbConRS232_2 = new System.Windows.Forms.ComboBox();
            this.labelConBaud2 = new System.Windows.Forms.Label();
            this.cbConRS232Baud2 = new System.Windows.Forms.ComboBox();
            this.labelConWiFiMode = new System.Windows.Forms.Label();
            this.cbConWiFiMode = new System.Windows.Forms.ComboBox();
            this.labelConNetName = new System.Windows.Forms.Label();
            this.cbConNetName = new System.Windows.Forms.ComboBox();
            this.label120 = new System.Windows.Forms.Label();
            this.gbIPAddr = new System.Windows.Forms.GroupBox();
            this.IPAddr1 = new System.Windows.Forms.TextBox();
            this.IPAddr2 = new System.Windows.Forms.TextBox();
            this.IPAddr3 = new System.Windows.Forms.TextBox();
            this.IPAddr4 = new System.Windows.Forms.TextBox();
            this.label20 = new System.Windows.Forms.Label();
            this.label121 = new System.Windows.Forms.Label();
            this.gbIPAddr2 = new System.Windows.Forms.GroupBox();
            this.IPAddr2_1 = new System.Windows.Forms.TextBox();
            this.IPAddr2_2 = new System.Windows.Forms.TextBox();
            this.IPAddr2_3 = new System.Windows.Forms.TextBox();
            this.IPAddr2_4 = new System.Windows.Forms.TextBox();
            this.pbConGasSide = new System.Windows.Forms.PictureBox();
            this.pbConArrows = new System.Windows.Forms.PictureBox();
            this.pbConSmokeSide = new System.Windows.Forms.PictureBox();
            this.pbConStatus = new System.Windows.Forms.ProgressBar();
            this.lblStatus = new System.Windows.Forms.Label();
            this.btnConConnect = new System.Windows.Forms.Button();
            this.btnConOffline = new System.Windows.Forms.Button();
            this.panInitializing = new System.Windows.Forms.Panel();
            this.lblInitStatus = new System.Windows.Forms.Label();
            this.pictureBox11 = new System.Windows.Forms.PictureBox();
            this.lblPrimary = new System.Windows.Forms.Label();
            this.lvInitGasInfo = new System.Windows.Forms.ListView();
            this.pictureBox12 = new System.Windows.Forms.PictureBox();
            this.lblSecondary = new System.Windows.Forms.Label();
            this.lvInitSmokeInfo = new System.Windows.Forms.ListView();
            this.tabsNewTest = new System.Windows.Forms.TabControl();
            this.tabNtTestType = new System.Windows.Forms.TabPage();
            this.tabNtNewRepeat = new System.Windows.Forms.TabPage();
            this.tabNtLocalOrMTS = new System.Windows.Forms.TabPage();
            this.tabNtVehicleType = new System.Windows.Forms.TabPage();
            this.tabNtFuelType = new System.Windows.Forms.TabPage();
            this.tabNtRpmType = new System.Windows.Forms.TabPage();
            this.tabNtEngType = new System.Windows.Forms.TabPage();
            this.tabNtVehicleDetail = new System.Windows.Forms.TabPage();
            this.panNtTestType = new System.Windows.Forms.Panel();
            this.lblNtTestTypeTitle = new System.Windows.Forms.Label();
            this.btnNtTtGasTest = new System.Windows.Forms.Button();
            this.btnNtTtSmokeTest = new System.Windows.Forms.Button();
            this.btnNtTtCombo = new System.Windows.Forms.Button();
            this.panNtNewRepeat = new System.Windows.Forms.Panel();
            this.lblNtNewRepeatTitle = new System.Windows.Forms.Label();
            this.btnNtNrStartNew = new System.Windows.Forms.Button();
            this.btnNtNrRepeat = new System.Windows.Forms.Button();
            this.panNtLocalOrMTS = new System.Windows.Forms.Panel();
            this.lblNtLocalOrMTSTitle = new System.Windows.Forms.Label();
            this.btnNtLmLocal = new System.Windows.Forms.Button();
            this.btnNtLmMTS = new System.Windows.Forms.Button();
            this.panNtVehType = new System.Windows.Forms.Panel();
            this.labelNtVtExaminer = new System.Windows.Forms.Label();
            this.cbNtVtExaminer = new System.Windows.Forms.ComboBox();
            this.btnNtVtCar = new System.Windows.Forms.Button();
            this.btnNtVtTruck = new System.Windows.Forms.Button();
            this.panNtFuelType = new System.Windows.Forms.Panel();
            this.lblNtFuelTypeTitle = new System.Windows.Forms.Label();
            this.btnNtFtPetrol = new System.Windows.Forms.Button();
            this.btnNtFtDiesel = new System.Windows.Forms.Button();
            this.btnNtFtLPG = new System.Windows.Forms.Button();
            this.btnNtFtCNG = new System.Windows.Forms.Button();
            this.panNtRpmType = new System.Windows.Forms.Panel();
            this.lblNtRpmTypeTitle = new System.Windows.Forms.Label();
            this.btnNtRtInductive = new System.Windows.Forms.Button();
            this.btnNtRtBatt = new System.Windows.Forms.Button();
            this.btnNtRtAccel = new System.Windows.Forms.Button();
            this.btnNtRtObd = new System.Windows.Forms.Button();
            this.btnNtRtManual = new System.Windows.Forms.Button();
            this.panNtEngType = new System.Windows.Forms.Panel();
            this.lblNtEngTypeTitle = new System.Windows.Forms.Label();
            this.btnNtEtNonturbo = new System.Windows.Forms.Button();
            this.btnNtEtTurbo = new System.Windows.Forms.Button();
            this.lblNtVdRego = new System.Windows.Forms.Label();
            this.txtNtVdRego = new System.Windows.Forms.TextBox();
            this.labelNtVdVin = new System.Windows.Forms.Label();
            this.txtNtVdVin = new System.Windows.Forms.TextBox();
            this.labelNtVdCustomer = new System.Windows.Forms.Label();
            this.txtNtVdCustomer = new System.Windows.Forms.TextBox();
            this.labelNtVdYear = new System.Windows.Forms.Label();
            this.cbNtVdYear = new System.Windows.Forms.ComboBox();
            this.labelNtVdMonth = new System.Windows.Forms.Label();
            this.cbNtVdMonth = new System.Windows.Forms.ComboBox();
            this.labelNtVdMake = new System.Windows.Forms.Label();
            this.cbNtVdMake = new System.Windows.Forms.ComboBox();
            this.labelNtVdModel = new System.Windows.Forms.Label();
            this.cbNtVdModel = new System.Windows.Forms.ComboBox();
            this.labelNtVdSeries = new System.Windows.Forms.Label();
            this.cbNtVdSeries = new System.Windows.Forms.ComboBox();
            this.labelNtVdBody = new System.Windows.Forms.Label();
            this.cbNtVdBody = new System.Windows.Forms.ComboBox();
            this.labelNtVdColor = new System.Windows.Forms.Label();
            this.cbNtVdColor = new System.Windows.Forms.ComboBox();
            this.labelNtVdEngineL = new System.Windows.Forms.Label();
            this.txtNtVdEngineL = new System.Windows.Forms.TextBox();
            this.labelNtVdOdo = new System.Windows.Forms.Label();
            this.txtNtVdOdo = new System.Windows.Forms.TextBox();
            this.cbNtVdOdoType = new System.Windows.Forms.ComboBox();
            this.labelNtVdCylinders = new System.Windows.Forms.Label();
            this.cbNtVdCylinders = new System.Windows.Forms.ComboBox();
            this.chkNtVdCorrelation = new System.Windows.Forms.CheckBox();
            this.pbNtVdWebcam = new System.Windows.Forms.PictureBox();
            this.label112 = new System.Windows.Forms.Label();
            this.lnkNtVdShowLimits = new System.Windows.Forms.LinkLabel();
            this.labelMfgPlate = new System.Windows.Forms.Label();
            this.cbMfgPlate = new System.Windows.Forms.CheckBox();
            this.labelMfgPlateValue = new System.Windows.Forms.Label();
            this.txtMfgPlateValue = new System.Windows.Forms.TextBox();
            this.labelPrintOutMsg = new System.Windows.Forms.Label();
            this.cbPrintOutMsg = new System.Windows.Forms.ComboBox();
            this.btnVhDetailsClear = new System.Windows.Forms.Button();
            this.btnNtVdBegin = new System.Windows.Forms.Button();
            this.lTestProcInstruction = new System.Windows.Forms.Label();
            this.lTestProcCountDown = new System.Windows.Forms.Label();
            this.lbTestProcOverview = new System.Windows.Forms.ListBox();
            this.panTestProcGraphs = new System.Windows.Forms.Panel();
            this.panTestProcSmokeData = new System.Windows.Forms.Panel();
            this.wbRptView = new System.Windows.Forms.WebBrowser();
            this.zgRptGasBar = new ZedGraph.ZedGraphControl();
            this.zgRptSmokeGraph = new ZedGraph.ZedGraphControl();
            this.pbRptSnap = new System.Windows.Forms.PictureBox();
            this.panIdxMain = new System.Windows.Forms.Panel();
            this.panIdxFilter = new System.Windows.Forms.Panel();
            this.labelIdxRego = new System.Windows.Forms.Label();
            this.txtIdxFilterRego = new System.Windows.Forms.TextBox();
            this.labelIdxCustomer = new System.Windows.Forms.Label();
            this.txtIdxFilterCustomer = new System.Windows.Forms.TextBox();
            this.labelIdxFrom = new System.Windows.Forms.Label();
            this.dateIdxFilterFrom = new System.Windows.Forms.DateTimePicker();
            this.labelIdxTo = new System.Windows.Forms.Label();
            this.dateIdxFilterTo = new System.Windows.Forms.DateTimePicker();
            this.btnIdxFilter = new System.Windows.Forms.Button();
            this.btnIdxClear = new System.Windows.Forms.Button();
            this.labelIdxTotal = new System.Windows.Forms.Label();
            this.lblIdxTotalTests = new System.Windows.Forms.Label();
            this.lvIdxReports = new System.Windows.Forms.ListView();
            this.panIdxBottom = new System.Windows.Forms.Panel();
            this.btnIdxShowReport = new System.Windows.Forms.Button();
            this.btnIdxExportReport = new System.Windows.Forms.Button();
            this.btnIdxImportReport = new System.Windows.Forms.Button();
            this.btnIdxRefresh = new System.Windows.Forms.Button();
            this.btnIdxSynchronise = new System.Windows.Forms.Button();
            this.btnIdxClose = new System.Windows.Forms.Button();
            this.panOptMain = new System.Windows.Forms.Panel();
            this.tabsOption = new System.Windows.Forms.TabControl();
            this.tabOptGeneral = new System.Windows.Forms.TabPage();
            this.tabOptTestParam = new System.Windows.Forms.TabPage();
            this.tabOptVehTypes = new System.Windows.Forms.TabPage();
            this.tabOptExaminers = new System.Windows.Forms.TabPage();
            this.tabOptReport = new System.Windows.Forms.TabPage();
            this.tabOptVTS = new System.Windows.Forms.TabPage();
            this.tabOptSmokeMeter = new System.Windows.Forms.TabPage();
            this.tabOptWebCam = new System.Windows.Forms.TabPage();
            this.tabOptVosaInterface = new System.Windows.Forms.TabPage();
            this.tabOptMTSKeys = new System.Windows.Forms.TabPage();
            this.tabOptWiFiSettings = new System.Windows.Forms.TabPage();
            this.labelOptGenUnits = new System.Windows.Forms.Label();
            this.cbOptGenUnits = new System.Windows.Forms.ComboBox();
            this.labelOptGenUnitOdometer = new System.Windows.Forms.Label();
            this.cbOptGenUnitOdometer = new System.Windows.Forms.ComboBox();
            this.chkOptGenCoAsPPM = new System.Windows.Forms.CheckBox();
            this.labelOptGenTemplate = new System.Windows.Forms.Label();
            this.txtOptGenTemplateFileTest = new System.Windows.Forms.TextBox();
            this.btnObtGenTemplateFileTestBrowse = new System.Windows.Forms.Button();
            this.cbOptGenSyncTime = new System.Windows.Forms.Button();
            this.cbOptGenLeakTest = new System.Windows.Forms.Button();
            this.btnCalibInstallO2 = new System.Windows.Forms.Button();
            this.btnObtGenDefaultSettings = new System.Windows.Forms.Button();
            this.chkOptTestLimitForce = new System.Windows.Forms.CheckBox();
            this.chkOptTestEnableDieselGasTest = new System.Windows.Forms.CheckBox();
            this.lvOptTestLimits = new System.Windows.Forms.ListView();
            this.btnOptTestLimitEdit = new System.Windows.Forms.Button();
            this.labelOptTestRespInitIdle = new System.Windows.Forms.Label();
            this.cbOptTestRespTimeInitIdle = new System.Windows.Forms.ComboBox();
            this.labelOptTestRespFastIdle = new System.Windows.Forms.Label();
            this.cbOptTestRespTimeFastIdle = new System.Windows.Forms.ComboBox();
            this.labelOptTestRespIdle = new System.Windows.Forms.Label();
            this.cbOptTestRespTimeIdle = new System.Windows.Forms.ComboBox();
            this.labelOptTestPrelude = new System.Windows.Forms.Label();
            this.cbOptTestPreludeTime = new System.Windows.Forms.ComboBox();
            this.chkOptTestSkipInitIdle = new System.Windows.Forms.CheckBox();
            this.chkOptTestPerform2ndFastIdle = new System.Windows.Forms.CheckBox();
            this.chkOptTestSkipOilTemp = new System.Windows.Forms.CheckBox();
            this.tvOptVehicles = new System.Windows.Forms.TreeView();
            this.btnOptVehiclesAdd = new System.Windows.Forms.Button();
            this.btnOptVehiclesEdit = new System.Windows.Forms.Button();
            this.btnOptVehiclesDel = new System.Windows.Forms.Button();
            this.btnOptUpdateVehicleDb = new System.Windows.Forms.Button();
            this.lvOptExaminers = new System.Windows.Forms.ListView();
            this.btnOptExaminerAdd = new System.Windows.Forms.Button();
            this.btnOptExaminerEdit = new System.Windows.Forms.Button();
            this.btnOptExaminerDel = new System.Windows.Forms.Button();
            this.ckOptReportVIN = new System.Windows.Forms.CheckBox();
            this.ckOptReportYoM = new System.Windows.Forms.CheckBox();
            this.ckOptReportBody = new System.Windows.Forms.CheckBox();
            this.ckOptReportEngineCC = new System.Windows.Forms.CheckBox();
            this.ckOptReportLambda = new System.Windows.Forms.CheckBox();
            this.ckOptReportAfr = new System.Windows.Forms.CheckBox();
            this.ckOptReportOilTemp = new System.Windows.Forms.CheckBox();
            this.ckOptReportShowCylinders = new System.Windows.Forms.CheckBox();
            this.ckOptReportShowGraphs = new System.Windows.Forms.CheckBox();
            this.ckOptReportShowGraphLimit = new System.Windows.Forms.CheckBox();
            this.ckOptReportShowVts = new System.Windows.Forms.CheckBox();
            this.labelOptVTSName = new System.Windows.Forms.Label();
            this.txtOptVTSName = new System.Windows.Forms.TextBox();
            this.labelOptVTSAddr = new System.Windows.Forms.Label();
            this.txtOptVTSAddr = new System.Windows.Forms.TextBox();
            this.labelOptVTSNumber = new System.Windows.Forms.Label();
            this.txtOptVTSNumber = new System.Windows.Forms.TextBox();
            this.labelOptSmokUnit = new System.Windows.Forms.Label();
            this.cbOptSmokUnit = new System.Windows.Forms.ComboBox();
            this.ckOptSmokWeeklyCheck = new System.Windows.Forms.CheckBox();
            this.labelWCFilterOpacity = new System.Windows.Forms.Label();
            this.txtWCFilterOpacity = new System.Windows.Forms.TextBox();
            this.labelWCFilterAbsorption = new System.Windows.Forms.Label();
            this.txtWCFilterAbsorption = new System.Windows.Forms.TextBox();
            this.btnOptSmokPair = new System.Windows.Forms.Button();
            this.ckOptWebCam = new System.Windows.Forms.CheckBox();
            this.labelOptWebCam = new System.Windows.Forms.Label();
            this.cbOptWebCam = new System.Windows.Forms.ComboBox();
            this.chkOptVosaGasEnable = new System.Windows.Forms.CheckBox();
            this.labelOptVosaGasPort = new System.Windows.Forms.Label();
            this.cbOptVosaGasPort = new System.Windows.Forms.ComboBox();
            this.chkOptVosaSmokeEnable = new System.Windows.Forms.CheckBox();
            this.labelOptVosaSmokePort = new System.Windows.Forms.Label();
            this.cbOptVosaSmokePort = new System.Windows.Forms.ComboBox();
            this.labelOptMTSKeys = new System.Windows.Forms.Label();
            this.btnOptMTSKeysBrowse = new System.Windows.Forms.Button();
            this.btnOptMTSKeysInstall = new System.Windows.Forms.Button();
            this.labelWCTitle = new System.Windows.Forms.Label();
            this.labelWCWiFiMode = new System.Windows.Forms.Label();
            this.cbWCWiFiMode = new System.Windows.Forms.ComboBox();
            this.labelWCSSID = new System.Windows.Forms.Label();
            this.cbWCSSID = new System.Windows.Forms.ComboBox();
            this.groupBox13 = new System.Windows.Forms.GroupBox();
            this.label137 = new System.Windows.Forms.Label();
            this.cbWCSecureType = new System.Windows.Forms.ComboBox();
            this.label138 = new System.Windows.Forms.Label();
            this.txtWCPassword = new System.Windows.Forms.TextBox();
            this.gbIP = new System.Windows.Forms.GroupBox();
            this.IP1 = new System.Windows.Forms.TextBox();
            this.IP2 = new System.Windows.Forms.TextBox();
            this.IP3 = new System.Windows.Forms.TextBox();
            this.IP4 = new System.Windows.Forms.TextBox();
            this.gbMask = new System.Windows.Forms.GroupBox();
            this.Mask1 = new System.Windows.Forms.TextBox();
            this.Mask2 = new System.Windows.Forms.TextBox();
            this.Mask3 = new System.Windows.Forms.TextBox();
            this.Mask4 = new System.Windows.Forms.TextBox();
            this.gbGateway = new System.Windows.Forms.GroupBox();
            this.GW1 = new System.Windows.Forms.TextBox();
            this.GW2 = new System.Windows.Forms.TextBox();
            this.GW3 = new System.Windows.Forms.TextBox();
            this.GW4 = new System.Windows.Forms.TextBox();
            this.chkWCAdvancedS = new System.Windows.Forms.CheckBox();
            this.label139 = new System.Windows.Forms.Label();
            this.txtWCTCPIPPort = new System.Windows.Forms.TextBox();
            this.label145 = new System.Windows.Forms.Label();
            this.txtWCWiFiCh = new System.Windows.Forms.TextBox();
            this.chkWCMACAddr = new System.Windows.Forms.CheckBox();
            this.btnWCResetDefault = new System.Windows.Forms.Button();
            this.btnWCSave = new System.Windows.Forms.Button();
            this.btnWCCancel = new System.Windows.Forms.Button();
            this.btnWCRestart = new System.Windows.Forms.Button();
            this.lblstaticMsg = new System.Windows.Forms.Label();
            this.gbSmokeWiFi = new System.Windows.Forms.GroupBox();
            this.labelSmokeWiFiMode = new System.Windows.Forms.Label();
            this.cbSmokeWiFiMode = new System.Windows.Forms.ComboBox();
            this.labelSmokeSSID = new System.Windows.Forms.Label();
            this.cbSmokeSSID = new System.Windows.Forms.ComboBox();
            this.gbSmokeTCP = new System.Windows.Forms.GroupBox();
            this.label170 = new System.Windows.Forms.Label();
            this.cbSmokeSecureType = new System.Windows.Forms.ComboBox();
            this.label169 = new System.Windows.Forms.Label();
            this.txtSmokePassword = new System.Windows.Forms.TextBox();
            this.gbSmokeIP = new System.Windows.Forms.GroupBox();
            this.SmokeIP1 = new System.Windows.Forms.TextBox();
            this.SmokeIP2 = new System.Windows.Forms.TextBox();
            this.SmokeIP3 = new System.Windows.Forms.TextBox();
            this.SmokeIP4 = new System.Windows.Forms.TextBox();
            this.gbSmokeMask = new System.Windows.Forms.GroupBox();
            this.SmokeMask1 = new System.Windows.Forms.TextBox();
            this.SmokeMask2 = new System.Windows.Forms.TextBox();
            this.SmokeMask3 = new System.Windows.Forms.TextBox();
            this.SmokeMask4 = new System.Windows.Forms.TextBox();
            this.gbSmokeGateway = new System.Windows.Forms.GroupBox();
            this.SmokeGW1 = new System.Windows.Forms.TextBox();
            this.SmokeGW2 = new System.Windows.Forms.TextBox();
            this.SmokeGW3 = new System.Windows.Forms.TextBox();
            this.SmokeGW4 = new System.Windows.Forms.TextBox();
            this.chkSmokeAdvancedS = new System.Windows.Forms.CheckBox();
            this.label175 = new System.Windows.Forms.Label();
            this.txtSmokeTCPIPPort = new System.Windows.Forms.TextBox();
            this.label174 = new System.Windows.Forms.Label();
            this.txtSmokeWiFiCh = new System.Windows.Forms.TextBox();
            this.chkSmokeMACAddr = new System.Windows.Forms.CheckBox();
            this.btnSmokeWiFiDefault = new System.Windows.Forms.Button();
            this.btnSmokeWiFiSave = new System.Windows.Forms.Button();
            this.btnSmokeWiFiReload = new System.Windows.Forms.Button();
            this.btnSmokeWiFiRestart = new System.Windows.Forms.Button();
            this.panAbtMain = new System.Windows.Forms.Panel();
            this.lAbtTitle = new System.Windows.Forms.Label();
            this.lAbtModel = new System.Windows.Forms.Label();
            this.lAbtVersion = new System.Windows.Forms.Label();
            this.lAbtBuildDate = new System.Windows.Forms.Label();
            this.lAbtCrc = new System.Windows.Forms.Label();
            this.lAbtCopyright = new System.Windows.Forms.Label();
            this.lnkAbtWebsite = new System.Windows.Forms.LinkLabel();
            this.groupBox5 = new System.Windows.Forms.GroupBox();
            this.lvAbtDevices = new System.Windows.Forms.ListView();
            this.btnAbtAddLic = new System.Windows.Forms.Button();
            this.columnHeader1 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader2 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader3 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader4 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader5 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader6 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader7 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader8 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader9 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader10 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader11 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader12 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader13 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader14 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader15 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader16 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader17 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader18 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader19 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader20 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader21 = new System.Windows.Forms.ColumnHeader();
            this.tsslStatus = new System.Windows.Forms.ToolStripStatusLabel();
            this.OpenFileDialog1 = new System.Windows.Forms.OpenFileDialog();
            this.OpenFileDialog2 = new System.Windows.Forms.OpenFileDialog();
            this.SaveFileDialog1 = new System.Windows.Forms.SaveFileDialog();
            this.tmrConRefresh = new System.Windows.Forms.Timer(this.components);
            this.menuVehicles = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.menuLicense = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.mnuVehiclesAddNewMake = new System.Windows.Forms.ToolStripMenuItem();
            this.mnuVehiclesAddNewModel = new System.Windows.Forms.ToolStripMenuItem();
            this.mnuVehiclesAddNewSeries = new System.Windows.Forms.ToolStripMenuItem();
            this.mnuVehiclesEdit = new System.Windows.Forms.ToolStripMenuItem();
            this.mnuVehiclesDelete = new System.Windows.Forms.ToolStripMenuItem();
            this.mnuVehiclesProperties = new System.Windows.Forms.ToolStripMenuItem();
            this.menuLicenseAdd = new System.Windows.Forms.ToolStripMenuItem();
            this.tabsMain.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pbSideBar)).BeginInit();
            this.stsMain.SuspendLayout();
            this.pageHome.SuspendLayout();
            this.pageConnection.SuspendLayout();
            this.pageInitialising.SuspendLayout();
            this.pageTestNew.SuspendLayout();
            this.pageTestProc.SuspendLayout();
            this.pageReport.SuspendLayout();
            this.pageIndex.SuspendLayout();
            this.pageOptions.SuspendLayout();
            this.pageAbout.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pbHomDevice)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.pbHomIcons)).BeginInit();
            this.panConMain.SuspendLayout();
            this.gbIPAddr.SuspendLayout();
            this.gbIPAddr2.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pbConGasSide)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.pbConArrows)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.pbConSmokeSide)).BeginInit();
            this.panInitializing.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox11)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox12)).BeginInit();
            this.tabsNewTest.SuspendLayout();
            this.tabNtTestType.SuspendLayout();
            this.tabNtNewRepeat.SuspendLayout();
            this.tabNtLocalOrMTS.SuspendLayout();
            this.tabNtVehicleType.SuspendLayout();
            this.tabNtFuelType.SuspendLayout();
            this.tabNtRpmType.SuspendLayout();
            this.tabNtEngType.SuspendLayout();
            this.tabNtVehicleDetail.SuspendLayout();
            this.panNtTestType.SuspendLayout();
            this.panNtNewRepeat.SuspendLayout();
            this.panNtLocalOrMTS.SuspendLayout();
            this.panNtVehType.SuspendLayout();
            this.panNtFuelType.SuspendLayout();
            this.panNtRpmType.SuspendLayout();
            this.panNtEngType.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pbNtVdWebcam)).BeginInit();
            this.panTestProcGraphs.SuspendLayout();
            this.panTestProcSmokeData.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pbRptSnap)).BeginInit();
            this.panIdxMain.SuspendLayout();
            this.panIdxFilter.SuspendLayout();
            this.panIdxBottom.SuspendLayout();
            this.panOptMain.SuspendLayout();
            this.tabsOption.SuspendLayout();
            this.tabOptGeneral.SuspendLayout();
            this.tabOptTestParam.SuspendLayout();
            this.tabOptVehTypes.SuspendLayout();
            this.tabOptExaminers.SuspendLayout();
            this.tabOptReport.SuspendLayout();
            this.tabOptVTS.SuspendLayout();
            this.tabOptSmokeMeter.SuspendLayout();
            this.tabOptWebCam.SuspendLayout();
            this.tabOptVosaInterface.SuspendLayout();
            this.tabOptMTSKeys.SuspendLayout();
            this.tabOptWiFiSettings.SuspendLayout();
            this.groupBox13.SuspendLayout();
            this.gbIP.SuspendLayout();
            this.gbMask.SuspendLayout();
            this.gbGateway.SuspendLayout();
            this.gbSmokeWiFi.SuspendLayout();
            this.gbSmokeTCP.SuspendLayout();
            this.gbSmokeIP.SuspendLayout();
            this.gbSmokeMask.SuspendLayout();
            this.gbSmokeGateway.SuspendLayout();
            this.panAbtMain.SuspendLayout();
            this.groupBox5.SuspendLayout();
            this.menuVehicles.SuspendLayout();
            this.menuLicense.SuspendLayout();
            this.SuspendLayout();
            // 
            // tabsMain
            // 
            this.tabsMain.Controls.Add(this.pageHome);
            this.tabsMain.Controls.Add(this.pageConnection);
            this.tabsMain.Controls.Add(this.pageInitialising);
            this.tabsMain.Controls.Add(this.pageTestNew);
            this.tabsMain.Controls.Add(this.pageTestProc);
            this.tabsMain.Controls.Add(this.pageReport);
            this.tabsMain.Controls.Add(this.pageIndex);
            this.tabsMain.Controls.Add(this.pageOptions);
            this.tabsMain.Controls.Add(this.pageAbout);
            this.tabsMain.Name = "tabsMain";
            this.tabsMain.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tabsMain.SelectedIndex = 0;
            this.tabsMain.TabIndex = 0;
            // 
            // pbSideBar
            // 
            this.pbSideBar.Name = "pbSideBar";
            this.pbSideBar.BackColor = System.Drawing.Color.WhiteSmoke;
            this.pbSideBar.Dock = System.Windows.Forms.DockStyle.Right;
            this.pbSideBar.Size = new System.Drawing.Size(110, 400);
            this.pbSideBar.TabStop = false;
            // 
            // stsMain
            // 
            this.stsMain.Name = "stsMain";
            this.stsMain.TabIndex = 1;
            this.stsMain.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
                        this.tsslStatus});
            this.stsMain.Location = new System.Drawing.Point(0, 678);
            this.stsMain.Size = new System.Drawing.Size(1024, 22);
            // 
            // pageHome
            // 
            this.pageHome.Controls.Add(this.pbHomDevice);
            this.pageHome.Controls.Add(this.pbHomIcons);
            this.pageHome.Name = "pageHome";
            this.pageHome.Padding = new System.Windows.Forms.Padding(3);
            this.pageHome.Size = new System.Drawing.Size(892, 600);
            this.pageHome.TabIndex = 0;
            this.pageHome.Text = "Home";
            this.pageHome.UseVisualStyleBackColor = true;
            // 
            // pageConnection
            // 
            this.pageConnection.Controls.Add(this.panConMain);
            this.pageConnection.Name = "pageConnection";
            this.pageConnection.Padding = new System.Windows.Forms.Padding(3);
            this.pageConnection.Size = new System.Drawing.Size(892, 600);
            this.pageConnection.TabIndex = 1;
            this.pageConnection.Text = "Connection";
            this.pageConnection.UseVisualStyleBackColor = true;
            // 
            // pageInitialising
            // 
            this.pageInitialising.Controls.Add(this.panInitializing);
            this.pageInitialising.Name = "pageInitialising";
            this.pageInitialising.Padding = new System.Windows.Forms.Padding(3);
            this.pageInitialising.Size = new System.Drawing.Size(892, 600);
            this.pageInitialising.TabIndex = 2;
            this.pageInitialising.Text = "Device Status";
            this.pageInitialising.UseVisualStyleBackColor = true;
            // 
            // pageTestNew
            // 
            this.pageTestNew.Controls.Add(this.tabsNewTest);
            this.pageTestNew.Name = "pageTestNew";
            this.pageTestNew.Padding = new System.Windows.Forms.Padding(3);
            this.pageTestNew.Size = new System.Drawing.Size(892, 600);
            this.pageTestNew.TabIndex = 3;
            this.pageTestNew.Text = "New Test";
            this.pageTestNew.UseVisualStyleBackColor = true;
            // 
            // pageTestProc
            // 
            this.pageTestProc.Controls.Add(this.lTestProcInstruction);
            this.pageTestProc.Controls.Add(this.lTestProcCountDown);
            this.pageTestProc.Controls.Add(this.lbTestProcOverview);
            this.pageTestProc.Controls.Add(this.panTestProcGraphs);
            this.pageTestProc.Controls.Add(this.panTestProcSmokeData);
            this.pageTestProc.Name = "pageTestProc";
            this.pageTestProc.Padding = new System.Windows.Forms.Padding(3);
            this.pageTestProc.Size = new System.Drawing.Size(892, 600);
            this.pageTestProc.TabIndex = 4;
            this.pageTestProc.Text = "Test Procedure";
            this.pageTestProc.UseVisualStyleBackColor = true;
            // 
            // pageReport
            // 
            this.pageReport.Controls.Add(this.wbRptView);
            this.pageReport.Controls.Add(this.zgRptGasBar);
            this.pageReport.Controls.Add(this.zgRptSmokeGraph);
            this.pageReport.Controls.Add(this.pbRptSnap);
            this.pageReport.Name = "pageReport";
            this.pageReport.Padding = new System.Windows.Forms.Padding(3);
            this.pageReport.Size = new System.Drawing.Size(892, 600);
            this.pageReport.TabIndex = 5;
            this.pageReport.Text = "Report";
            this.pageReport.UseVisualStyleBackColor = true;
            // 
            // pageIndex
            // 
            this.pageIndex.Controls.Add(this.panIdxMain);
            this.pageIndex.Name = "pageIndex";
            this.pageIndex.Padding = new System.Windows.Forms.Padding(3);
            this.pageIndex.Size = new System.Drawing.Size(892, 600);
            this.pageIndex.TabIndex = 6;
            this.pageIndex.Text = "Reports Index";
            this.pageIndex.UseVisualStyleBackColor = true;
            // 
            // pageOptions
            // 
            this.pageOptions.Controls.Add(this.panOptMain);
            this.pageOptions.Name = "pageOptions";
            this.pageOptions.Padding = new System.Windows.Forms.Padding(3);
            this.pageOptions.Size = new System.Drawing.Size(892, 600);
            this.pageOptions.TabIndex = 7;
            this.pageOptions.Text = "Options";
            this.pageOptions.UseVisualStyleBackColor = true;
            // 
            // pageAbout
            // 
            this.pageAbout.Controls.Add(this.panAbtMain);
            this.pageAbout.ContextMenuStrip = this.menuLicense;
            this.pageAbout.Name = "pageAbout";
            this.pageAbout.Padding = new System.Windows.Forms.Padding(3);
            this.pageAbout.Size = new System.Drawing.Size(892, 600);
            this.pageAbout.TabIndex = 8;
            this.pageAbout.Text = "About";
            this.pageAbout.UseVisualStyleBackColor = true;
            // 
            // pbHomDevice
            // 
            this.pbHomDevice.Location = new System.Drawing.Point(0, 0);
            this.pbHomDevice.Name = "pbHomDevice";
            this.pbHomDevice.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom;
            this.pbHomDevice.Size = new System.Drawing.Size(900, 400);
            this.pbHomDevice.TabStop = false;
            // 
            // pbHomIcons
            // 
            this.pbHomIcons.Location = new System.Drawing.Point(0, 450);
            this.pbHomIcons.Name = "pbHomIcons";
            this.pbHomIcons.Size = new System.Drawing.Size(900, 90);
            this.pbHomIcons.TabStop = false;
            // 
            // panConMain
            // 
            this.panConMain.Controls.Add(this.btnConGas);
            this.panConMain.Controls.Add(this.btnConSmoke);
            this.panConMain.Controls.Add(this.btnConCombo);
            this.panConMain.Controls.Add(this.rbConRS232);
            this.panConMain.Controls.Add(this.rbConWiFi);
            this.panConMain.Controls.Add(this.rbConBoth);
            this.panConMain.Controls.Add(this.label143);
            this.panConMain.Controls.Add(this.cbConDevice);
            this.panConMain.Controls.Add(this.label8);
            this.panConMain.Controls.Add(this.cbConRS232);
            this.panConMain.Controls.Add(this.labelConBaud);
            this.panConMain.Controls.Add(this.cbConRS232Baud);
            this.panConMain.Controls.Add(this.label34);
            this.panConMain.Controls.Add(this.cbConRS232_2);
            this.panConMain.Controls.Add(this.labelConBaud2);
            this.panConMain.Controls.Add(this.cbConRS232Baud2);
            this.panConMain.Controls.Add(this.labelConWiFiMode);
            this.panConMain.Controls.Add(this.cbConWiFiMode);
            this.panConMain.Controls.Add(this.labelConNetName);
            this.panConMain.Controls.Add(this.cbConNetName);
            this.panConMain.Controls.Add(this.label120);
            this.panConMain.Controls.Add(this.gbIPAddr);
            this.panConMain.Controls.Add(this.label20);
            this.panConMain.Controls.Add(this.label121);
            this.panConMain.Controls.Add(this.gbIPAddr2);
            this.panConMain.Controls.Add(this.pbConGasSide);
            this.panConMain.Controls.Add(this.pbConArrows);
            this.panConMain.Controls.Add(this.pbConSmokeSide);
            this.panConMain.Controls.Add(this.pbConStatus);
            this.panConMain.Controls.Add(this.lblStatus);
            this.panConMain.Controls.Add(this.btnConConnect);
            this.panConMain.Controls.Add(this.btnConOffline);
            this.panConMain.Location = new System.Drawing.Point(100, 20);
            this.panConMain.Name = "panConMain";
            this.panConMain.Size = new System.Drawing.Size(720, 520);
            this.panConMain.TabIndex = 0;
            // 
            // btnConGas
            // 
            this.btnConGas.Location = new System.Drawing.Point(26, 10);
            this.btnConGas.Name = "btnConGas";
            this.btnConGas.Size = new System.Drawing.Size(140, 50);
            this.btnConGas.TabIndex = 0;
            this.btnConGas.Text = "Gas Analyser";
            this.btnConGas.UseVisualStyleBackColor = true;
            // 
            // btnConSmoke
            // 
            this.btnConSmoke.Location = new System.Drawing.Point(176, 10);
            this.btnConSmoke.Name = "btnConSmoke";
            this.btnConSmoke.Size = new System.Drawing.Size(140, 50);
            this.btnConSmoke.TabIndex = 1;
            this.btnConSmoke.Text = "Smoke Meter";
            this.btnConSmoke.UseVisualStyleBackColor = true;
            // 
            // btnConCombo
            // 
            this.btnConCombo.Location = new System.Drawing.Point(326, 10);
            this.btnConCombo.Name = "btnConCombo";
            this.btnConCombo.Size = new System.Drawing.Size(140, 50);
            this.btnConCombo.TabIndex = 2;
            this.btnConCombo.Text = "Gas + Smoke";
            this.btnConCombo.UseVisualStyleBackColor = true;
            // 
            // rbConRS232
            // 
            this.rbConRS232.Location = new System.Drawing.Point(26, 70);
            this.rbConRS232.Name = "rbConRS232";
            this.rbConRS232.Size = new System.Drawing.Size(100, 24);
            this.rbConRS232.TabIndex = 3;
            this.rbConRS232.Text = "RS232";
            this.rbConRS232.UseVisualStyleBackColor = true;
            // 
            // rbConWiFi
            // 
            this.rbConWiFi.Location = new System.Drawing.Point(136, 70);
            this.rbConWiFi.Name = "rbConWiFi";
            this.rbConWiFi.Size = new System.Drawing.Size(100, 24);
            this.rbConWiFi.TabIndex = 4;
            this.rbConWiFi.Text = "WiFi";
            this.rbConWiFi.UseVisualStyleBackColor = true;
            // 
            // rbConBoth
            // 
            this.rbConBoth.Location = new System.Drawing.Point(246, 70);
            this.rbConBoth.Name = "rbConBoth";
            this.rbConBoth.Size = new System.Drawing.Size(120, 24);
            this.rbConBoth.TabIndex = 5;
            this.rbConBoth.Text = "RS232 + WiFi";
            this.rbConBoth.UseVisualStyleBackColor = true;
            // 
            // label143
            // 
            this.label143.AutoSize = true;
            this.label143.Location = new System.Drawing.Point(26, 110);
            this.label143.Name = "label143";
            this.label143.TabIndex = 6;
            this.label143.Text = "Device on serial:";
            // 
            // cbConDevice
            // 
            this.cbConDevice.FormattingEnabled = true;
            this.cbConDevice.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbConDevice.Items.AddRange(new object[] {
                        "Gas Analyser",
                        "Smoke Meter"});
            this.cbConDevice.Location = new System.Drawing.Point(150, 106);
            this.cbConDevice.Name = "cbConDevice";
            this.cbConDevice.Size = new System.Drawing.Size(200, 24);
            this.cbConDevice.TabIndex = 7;
            // 
            // label8
            // 
            this.label8.AutoSize = true;
            this.label8.Location = new System.Drawing.Point(26, 144);
            this.label8.Name = "label8";
            this.label8.TabIndex = 8;
            this.label8.Text = "Com Port:";
            // 
            // cbConRS232
            // 
            this.cbConRS232.FormattingEnabled = true;
            this.cbConRS232.Location = new System.Drawing.Point(150, 140);
            this.cbConRS232.Name = "cbConRS232";
            this.cbConRS232.Size = new System.Drawing.Size(120, 24);
            this.cbConRS232.TabIndex = 9;
            // 
            // labelConBaud
            // 
            this.labelConBaud.AutoSize = true;
            this.labelConBaud.Location = new System.Drawing.Point(290, 144);
            this.labelConBaud.Name = "labelConBaud";
            this.labelConBaud.TabIndex = 10;
            this.labelConBaud.Text = "Baud:";
            // 
            // cbConRS232Baud
            // 
            this.cbConRS232Baud.FormattingEnabled = true;
            this.cbConRS232Baud.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbConRS232Baud.Items.AddRange(new object[] {
                        "9600",
                        "19200",
                        "115200"});
            this.cbConRS232Baud.Location = new System.Drawing.Point(350, 140);
            this.cbConRS232Baud.Name = "cbConRS232Baud";
            this.cbConRS232Baud.Size = new System.Drawing.Size(100, 24);
            this.cbConRS232Baud.TabIndex = 11;
            // 
            // label34
            // 
            this.label34.AutoSize = true;
            this.label34.Location = new System.Drawing.Point(26, 179);
            this.label34.Name = "label34";
            this.label34.TabIndex = 12;
            this.label34.Text = "Smoke Com Port:";
            // 
            // cbConRS232_2
            // 
            this.cbConRS232_2.FormattingEnabled = true;
            this.cbConRS232_2.Location = new System.Drawing.Point(150, 175);
            this.cbConRS232_2.Name = "cbConRS232_2";
            this.cbConRS232_2.Size = new System.Drawing.Size(120, 24);
            this.cbConRS232_2.TabIndex = 13;
            // 
            // labelConBaud2
            // 
            this.labelConBaud2.AutoSize = true;
            this.labelConBaud2.Location = new System.Drawing.Point(290, 179);
            this.labelConBaud2.Name = "labelConBaud2";
            this.labelConBaud2.TabIndex = 14;
            this.labelConBaud2.Text = "Baud:";
            // 
            // cbConRS232Baud2
            // 
            this.cbConRS232Baud2.FormattingEnabled = true;
            this.cbConRS232Baud2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbConRS232Baud2.Items.AddRange(new object[] {
                        "9600",
                        "19200",
                        "115200"});
            this.cbConRS232Baud2.Location = new System.Drawing.Point(350, 175);
            this.cbConRS232Baud2.Name = "cbConRS232Baud2";
            this.cbConRS232Baud2.Size = new System.Drawing.Size(100, 24);
            this.cbConRS232Baud2.TabIndex = 15;
            // 
            // labelConWiFiMode
            // 
            this.labelConWiFiMode.AutoSize = true;
            this.labelConWiFiMode.Location = new System.Drawing.Point(26, 214);
            this.labelConWiFiMode.Name = "labelConWiFiMode";
            this.labelConWiFiMode.TabIndex = 16;
            this.labelConWiFiMode.Text = "WiFi mode:";
            // 
            // cbConWiFiMode
            // 
            this.cbConWiFiMode.FormattingEnabled = true;
            this.cbConWiFiMode.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbConWiFiMode.Items.AddRange(new object[] {
                        "Direct (WPA2)",
                        "Via router"});
            this.cbConWiFiMode.Location = new System.Drawing.Point(150, 210);
            this.cbConWiFiMode.Name = "cbConWiFiMode";
            this.cbConWiFiMode.Size = new System.Drawing.Size(200, 24);
            this.cbConWiFiMode.TabIndex = 17;
            // 
            // labelConNetName
            // 
            this.labelConNetName.AutoSize = true;
            this.labelConNetName.Location = new System.Drawing.Point(26, 249);
            this.labelConNetName.Name = "labelConNetName";
            this.labelConNetName.TabIndex = 18;
            this.labelConNetName.Text = "Network name:";
            // 
            // cbConNetName
            // 
            this.cbConNetName.FormattingEnabled = true;
            this.cbConNetName.Location = new System.Drawing.Point(150, 245);
            this.cbConNetName.Name = "cbConNetName";
            this.cbConNetName.Size = new System.Drawing.Size(200, 24);
            this.cbConNetName.TabIndex = 19;
            // 
            // label120
            // 
            this.label120.AutoSize = true;
            this.label120.Location = new System.Drawing.Point(26, 290);
            this.label120.Name = "label120";
            this.label120.TabIndex = 20;
            this.label120.Text = "IP Address of Gas Analyser:";
            // 
            // gbIPAddr
            // 
            this.gbIPAddr.Controls.Add(this.IPAddr1);
            this.gbIPAddr.Controls.Add(this.IPAddr2);
            this.gbIPAddr.Controls.Add(this.IPAddr3);
            this.gbIPAddr.Controls.Add(this.IPAddr4);
            this.gbIPAddr.Location = new System.Drawing.Point(220, 276);
            this.gbIPAddr.Name = "gbIPAddr";
            this.gbIPAddr.Size = new System.Drawing.Size(210, 44);
            this.gbIPAddr.TabIndex = 21;
            // 
            // IPAddr1
            // 
            this.IPAddr1.Location = new System.Drawing.Point(8, 15);
            this.IPAddr1.Name = "IPAddr1";
            this.IPAddr1.MaxLength = 3;
            this.IPAddr1.Size = new System.Drawing.Size(42, 20);
            this.IPAddr1.TabIndex = 0;
            // 
            // IPAddr2
            // 
            this.IPAddr2.Location = new System.Drawing.Point(58, 15);
            this.IPAddr2.Name = "IPAddr2";
            this.IPAddr2.MaxLength = 3;
            this.IPAddr2.Size = new System.Drawing.Size(42, 20);
            this.IPAddr2.TabIndex = 1;
            // 
            // IPAddr3
            // 
            this.IPAddr3.Location = new System.Drawing.Point(108, 15);
            this.IPAddr3.Name = "IPAddr3";
            this.IPAddr3.MaxLength = 3;
            this.IPAddr3.Size = new System.Drawing.Size(42, 20);
            this.IPAddr3.TabIndex = 2;
            // 
            // IPAddr4
            // 
            this.IPAddr4.Location = new System.Drawing.Point(158, 15);
            this.IPAddr4.Name = "IPAddr4";
            this.IPAddr4.MaxLength = 3;
            this.IPAddr4.Size = new System.Drawing.Size(42, 20);
            this.IPAddr4.TabIndex = 3;
            // 
            // label20
            // 
            this.label20.AutoSize = true;
            this.label20.Location = new System.Drawing.Point(440, 290);
            this.label20.Name = "label20";
            this.label20.TabIndex = 22;
            this.label20.Text = "";
            // 
            // label121
            // 
            this.label121.AutoSize = true;
            this.label121.Location = new System.Drawing.Point(26, 340);
            this.label121.Name = "label121";
            this.label121.TabIndex = 23;
            this.label121.Text = "IP Address of Smoke Meter:";
            // 
            // gbIPAddr2
            // 
            this.gbIPAddr2.Controls.Add(this.IPAddr2_1);
            this.gbIPAddr2.Controls.Add(this.IPAddr2_2);
            this.gbIPAddr2.Controls.Add(this.IPAddr2_3);
            this.gbIPAddr2.Controls.Add(this.IPAddr2_4);
            this.gbIPAddr2.Location = new System.Drawing.Point(220, 326);
            this.gbIPAddr2.Name = "gbIPAddr2";
            this.gbIPAddr2.Size = new System.Drawing.Size(210, 44);
            this.gbIPAddr2.TabIndex = 24;
            // 
            // IPAddr2_1
            // 
            this.IPAddr2_1.Location = new System.Drawing.Point(8, 15);
            this.IPAddr2_1.Name = "IPAddr2_1";
            this.IPAddr2_1.MaxLength = 3;
            this.IPAddr2_1.Size = new System.Drawing.Size(42, 20);
            this.IPAddr2_1.TabIndex = 0;
            // 
            // IPAddr2_2
            // 
            this.IPAddr2_2.Location = new System.Drawing.Point(58, 15);
            this.IPAddr2_2.Name = "IPAddr2_2";
            this.IPAddr2_2.MaxLength = 3;
            this.IPAddr2_2.Size = new System.Drawing.Size(42, 20);
            this.IPAddr2_2.TabIndex = 1;
            // 
            // IPAddr2_3
            // 
            this.IPAddr2_3.Location = new System.Drawing.Point(108, 15);
            this.IPAddr2_3.Name = "IPAddr2_3";
            this.IPAddr2_3.MaxLength = 3;
            this.IPAddr2_3.Size = new System.Drawing.Size(42, 20);
            this.IPAddr2_3.TabIndex = 2;
            // 
            // IPAddr2_4
            // 
            this.IPAddr2_4.Location = new System.Drawing.Point(158, 15);
            this.IPAddr2_4.Name = "IPAddr2_4";
            this.IPAddr2_4.MaxLength = 3;
            this.IPAddr2_4.Size = new System.Drawing.Size(42, 20);
            this.IPAddr2_4.TabIndex = 3;
            // 
            // pbConGasSide
            // 
            this.pbConGasSide.Location = new System.Drawing.Point(480, 90);
            this.pbConGasSide.Name = "pbConGasSide";
            this.pbConGasSide.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom;
            this.pbConGasSide.Size = new System.Drawing.Size(70, 70);
            this.pbConGasSide.TabStop = false;
            // 
            // pbConArrows
            // 
            this.pbConArrows.Location = new System.Drawing.Point(555, 90);
            this.pbConArrows.Name = "pbConArrows";
            this.pbConArrows.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom;
            this.pbConArrows.Size = new System.Drawing.Size(80, 70);
            this.pbConArrows.TabStop = false;
            // 
            // pbConSmokeSide
            // 
            this.pbConSmokeSide.Location = new System.Drawing.Point(640, 90);
            this.pbConSmokeSide.Name = "pbConSmokeSide";
            this.pbConSmokeSide.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom;
            this.pbConSmokeSide.Size = new System.Drawing.Size(70, 70);
            this.pbConSmokeSide.TabStop = false;
            // 
            // pbConStatus
            // 
            this.pbConStatus.Location = new System.Drawing.Point(26, 390);
            this.pbConStatus.Name = "pbConStatus";
            this.pbConStatus.Size = new System.Drawing.Size(560, 20);
            this.pbConStatus.TabIndex = 25;
            // 
            // lblStatus
            // 
            this.lblStatus.AutoSize = true;
            this.lblStatus.Location = new System.Drawing.Point(26, 418);
            this.lblStatus.Name = "lblStatus";
            this.lblStatus.TabIndex = 26;
            this.lblStatus.Text = "Status: Idle";
            // 
            // btnConConnect
            // 
            this.btnConConnect.Location = new System.Drawing.Point(26, 450);
            this.btnConConnect.Name = "btnConConnect";
            this.btnConConnect.Size = new System.Drawing.Size(150, 45);
            this.btnConConnect.TabIndex = 27;
            this.btnConConnect.Text = "Connect";
            this.btnConConnect.UseVisualStyleBackColor = true;
            // 
            // btnConOffline
            // 
            this.btnConOffline.Location = new System.Drawing.Point(190, 450);
            this.btnConOffline.Name = "btnConOffline";
            this.btnConOffline.Size = new System.Drawing.Size(150, 45);
            this.btnConOffline.TabIndex = 28;
            this.btnConOffline.Text = "Offline";
            this.btnConOffline.UseVisualStyleBackColor = true;
            // 
            // panInitializing
            // 
            this.panInitializing.Controls.Add(this.lblInitStatus);
            this.panInitializing.Controls.Add(this.pictureBox11);
            this.panInitializing.Controls.Add(this.lblPrimary);
            this.panInitializing.Controls.Add(this.lvInitGasInfo);
            this.panInitializing.Controls.Add(this.pictureBox12);
            this.panInitializing.Controls.Add(this.lblSecondary);
            this.panInitializing.Controls.Add(this.lvInitSmokeInfo);
            this.panInitializing.Location = new System.Drawing.Point(40, 40);
            this.panInitializing.Name = "panInitializing";
            this.panInitializing.Size = new System.Drawing.Size(820, 460);
            this.panInitializing.TabIndex = 0;
            // 
            // lblInitStatus
            // 
            this.lblInitStatus.Location = new System.Drawing.Point(10, 10);
            this.lblInitStatus.Name = "lblInitStatus";
            this.lblInitStatus.Size = new System.Drawing.Size(800, 24);
            this.lblInitStatus.TabIndex = 0;
            this.lblInitStatus.Text = "";
            // 
            // pictureBox11
            // 
            this.pictureBox11.Location = new System.Drawing.Point(10, 40);
            this.pictureBox11.Name = "pictureBox11";
            this.pictureBox11.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom;
            this.pictureBox11.Size = new System.Drawing.Size(120, 90);
            this.pictureBox11.TabStop = false;
            // 
            // lblPrimary
            // 
            this.lblPrimary.AutoSize = true;
            this.lblPrimary.Location = new System.Drawing.Point(140, 70);
            this.lblPrimary.Name = "lblPrimary";
            this.lblPrimary.TabIndex = 1;
            this.lblPrimary.Text = "Gas Analyser";
            // 
            // lvInitGasInfo
            // 
            this.lvInitGasInfo.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
                        this.columnHeader1,
                        this.columnHeader2});
            this.lvInitGasInfo.FullRowSelect = true;
            this.lvInitGasInfo.HideSelection = false;
            this.lvInitGasInfo.MultiSelect = false;
            this.lvInitGasInfo.UseCompatibleStateImageBehavior = false;
            this.lvInitGasInfo.View = System.Windows.Forms.View.Details;
            this.lvInitGasInfo.Location = new System.Drawing.Point(10, 140);
            this.lvInitGasInfo.Name = "lvInitGasInfo";
            this.lvInitGasInfo.Size = new System.Drawing.Size(395, 300);
            this.lvInitGasInfo.TabIndex = 2;
            // 
            // pictureBox12
            // 
            this.pictureBox12.Location = new System.Drawing.Point(415, 40);
            this.pictureBox12.Name = "pictureBox12";
            this.pictureBox12.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom;
            this.pictureBox12.Size = new System.Drawing.Size(120, 90);
            this.pictureBox12.TabStop = false;
            // 
            // lblSecondary
            // 
            this.lblSecondary.AutoSize = true;
            this.lblSecondary.Location = new System.Drawing.Point(545, 70);
            this.lblSecondary.Name = "lblSecondary";
            this.lblSecondary.TabIndex = 3;
            this.lblSecondary.Text = "Opacity Meter";
            // 
            // lvInitSmokeInfo
            // 
            this.lvInitSmokeInfo.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
                        this.columnHeader3,
                        this.columnHeader4});
            this.lvInitSmokeInfo.FullRowSelect = true;
            this.lvInitSmokeInfo.HideSelection = false;
            this.lvInitSmokeInfo.MultiSelect = false;
            this.lvInitSmokeInfo.UseCompatibleStateImageBehavior = false;
            this.lvInitSmokeInfo.View = System.Windows.Forms.View.Details;
            this.lvInitSmokeInfo.Location = new System.Drawing.Point(415, 140);
            this.lvInitSmokeInfo.Name = "lvInitSmokeInfo";
            this.lvInitSmokeInfo.Size = new System.Drawing.Size(395, 300);
            this.lvInitSmokeInfo.TabIndex = 4;
            // 
            // tabsNewTest
            // 
            this.tabsNewTest.Controls.Add(this.tabNtTestType);
            this.tabsNewTest.Controls.Add(this.tabNtNewRepeat);
            this.tabsNewTest.Controls.Add(this.tabNtLocalOrMTS);
            this.tabsNewTest.Controls.Add(this.tabNtVehicleType);
            this.tabsNewTest.Controls.Add(this.tabNtFuelType);
            this.tabsNewTest.Controls.Add(this.tabNtRpmType);
            this.tabsNewTest.Controls.Add(this.tabNtEngType);
            this.tabsNewTest.Controls.Add(this.tabNtVehicleDetail);
            this.tabsNewTest.Location = new System.Drawing.Point(0, 0);
            this.tabsNewTest.Name = "tabsNewTest";
            this.tabsNewTest.SelectedIndex = 0;
            this.tabsNewTest.Size = new System.Drawing.Size(900, 600);
            this.tabsNewTest.TabIndex = 0;
            // 
            // tabNtTestType
            // 
            this.tabNtTestType.Controls.Add(this.panNtTestType);
            this.tabNtTestType.Name = "tabNtTestType";
            this.tabNtTestType.Padding = new System.Windows.Forms.Padding(3);
            this.tabNtTestType.Size = new System.Drawing.Size(892, 600);
            this.tabNtTestType.TabIndex = 0;
            this.tabNtTestType.Text = "Test Type";
            this.tabNtTestType.UseVisualStyleBackColor = true;
            // 
            // tabNtNewRepeat
            // 
            this.tabNtNewRepeat.Controls.Add(this.panNtNewRepeat);
            this.tabNtNewRepeat.Name = "tabNtNewRepeat";
            this.tabNtNewRepeat.Padding = new System.Windows.Forms.Padding(3);
            this.tabNtNewRepeat.Size = new System.Drawing.Size(892, 600);
            this.tabNtNewRepeat.TabIndex = 1;
            this.tabNtNewRepeat.Text = "New or Repeat";
            this.tabNtNewRepeat.UseVisualStyleBackColor = true;
            // 
            // tabNtLocalOrMTS
            // 
            this.tabNtLocalOrMTS.Controls.Add(this.panNtLocalOrMTS);
            this.tabNtLocalOrMTS.Name = "tabNtLocalOrMTS";
            this.tabNtLocalOrMTS.Padding = new System.Windows.Forms.Padding(3);
            this.tabNtLocalOrMTS.Size = new System.Drawing.Size(892, 600);
            this.tabNtLocalOrMTS.TabIndex = 2;
            this.tabNtLocalOrMTS.Text = "Local or MTS";
            this.tabNtLocalOrMTS.UseVisualStyleBackColor = true;
            // 
            // tabNtVehicleType
            // 
            this.tabNtVehicleType.Controls.Add(this.panNtVehType);
            this.tabNtVehicleType.Name = "tabNtVehicleType";
            this.tabNtVehicleType.Padding = new System.Windows.Forms.Padding(3);
            this.tabNtVehicleType.Size = new System.Drawing.Size(892, 600);
            this.tabNtVehicleType.TabIndex = 3;
            this.tabNtVehicleType.Text = "Vehicle Type";
            this.tabNtVehicleType.UseVisualStyleBackColor = true;
            // 
            // tabNtFuelType
            // 
            this.tabNtFuelType.Controls.Add(this.panNtFuelType);
            this.tabNtFuelType.Name = "tabNtFuelType";
            this.tabNtFuelType.Padding = new System.Windows.Forms.Padding(3);
            this.tabNtFuelType.Size = new System.Drawing.Size(892, 600);
            this.tabNtFuelType.TabIndex = 4;
            this.tabNtFuelType.Text = "Fuel Type";
            this.tabNtFuelType.UseVisualStyleBackColor = true;
            // 
            // tabNtRpmType
            // 
            this.tabNtRpmType.Controls.Add(this.panNtRpmType);
            this.tabNtRpmType.Name = "tabNtRpmType";
            this.tabNtRpmType.Padding = new System.Windows.Forms.Padding(3);
            this.tabNtRpmType.Size = new System.Drawing.Size(892, 600);
            this.tabNtRpmType.TabIndex = 5;
            this.tabNtRpmType.Text = "RPM Type";
            this.tabNtRpmType.UseVisualStyleBackColor = true;
            // 
            // tabNtEngType
            // 
            this.tabNtEngType.Controls.Add(this.panNtEngType);
            this.tabNtEngType.Name = "tabNtEngType";
            this.tabNtEngType.Padding = new System.Windows.Forms.Padding(3);
            this.tabNtEngType.Size = new System.Drawing.Size(892, 600);
            this.tabNtEngType.TabIndex = 6;
            this.tabNtEngType.Text = "Engine Type";
            this.tabNtEngType.UseVisualStyleBackColor = true;
            // 
            // tabNtVehicleDetail
            // 
            this.tabNtVehicleDetail.Controls.Add(this.lblNtVdRego);
            this.tabNtVehicleDetail.Controls.Add(this.txtNtVdRego);
            this.tabNtVehicleDetail.Controls.Add(this.labelNtVdVin);
            this.tabNtVehicleDetail.Controls.Add(this.txtNtVdVin);
            this.tabNtVehicleDetail.Controls.Add(this.labelNtVdCustomer);
            this.tabNtVehicleDetail.Controls.Add(this.txtNtVdCustomer);
            this.tabNtVehicleDetail.Controls.Add(this.labelNtVdYear);
            this.tabNtVehicleDetail.Controls.Add(this.cbNtVdYear);
            this.tabNtVehicleDetail.Controls.Add(this.labelNtVdMonth);
            this.tabNtVehicleDetail.Controls.Add(this.cbNtVdMonth);
            this.tabNtVehicleDetail.Controls.Add(this.labelNtVdMake);
            this.tabNtVehicleDetail.Controls.Add(this.cbNtVdMake);
            this.tabNtVehicleDetail.Controls.Add(this.labelNtVdModel);
            this.tabNtVehicleDetail.Controls.Add(this.cbNtVdModel);
            this.tabNtVehicleDetail.Controls.Add(this.labelNtVdSeries);
            this.tabNtVehicleDetail.Controls.Add(this.cbNtVdSeries);
            this.tabNtVehicleDetail.Controls.Add(this.labelNtVdBody);
            this.tabNtVehicleDetail.Controls.Add(this.cbNtVdBody);
            this.tabNtVehicleDetail.Controls.Add(this.labelNtVdColor);
            this.tabNtVehicleDetail.Controls.Add(this.cbNtVdColor);
            this.tabNtVehicleDetail.Controls.Add(this.labelNtVdEngineL);
            this.tabNtVehicleDetail.Controls.Add(this.txtNtVdEngineL);
            this.tabNtVehicleDetail.Controls.Add(this.labelNtVdOdo);
            this.tabNtVehicleDetail.Controls.Add(this.txtNtVdOdo);
            this.tabNtVehicleDetail.Controls.Add(this.cbNtVdOdoType);
            this.tabNtVehicleDetail.Controls.Add(this.labelNtVdCylinders);
            this.tabNtVehicleDetail.Controls.Add(this.cbNtVdCylinders);
            this.tabNtVehicleDetail.Controls.Add(this.chkNtVdCorrelation);
            this.tabNtVehicleDetail.Controls.Add(this.pbNtVdWebcam);
            this.tabNtVehicleDetail.Controls.Add(this.label112);
            this.tabNtVehicleDetail.Controls.Add(this.lnkNtVdShowLimits);
            this.tabNtVehicleDetail.Controls.Add(this.labelMfgPlate);
            this.tabNtVehicleDetail.Controls.Add(this.cbMfgPlate);
            this.tabNtVehicleDetail.Controls.Add(this.labelMfgPlateValue);
            this.tabNtVehicleDetail.Controls.Add(this.txtMfgPlateValue);
            this.tabNtVehicleDetail.Controls.Add(this.labelPrintOutMsg);
            this.tabNtVehicleDetail.Controls.Add(this.cbPrintOutMsg);
            this.tabNtVehicleDetail.Controls.Add(this.btnVhDetailsClear);
            this.tabNtVehicleDetail.Controls.Add(this.btnNtVdBegin);
            this.tabNtVehicleDetail.Name = "tabNtVehicleDetail";
            this.tabNtVehicleDetail.Padding = new System.Windows.Forms.Padding(3);
            this.tabNtVehicleDetail.Size = new System.Drawing.Size(892, 600);
            this.tabNtVehicleDetail.TabIndex = 7;
            this.tabNtVehicleDetail.Text = "Vehicle Details";
            this.tabNtVehicleDetail.UseVisualStyleBackColor = true;
            // 
            // panNtTestType
            // 
            this.panNtTestType.Controls.Add(this.lblNtTestTypeTitle);
            this.panNtTestType.Controls.Add(this.btnNtTtGasTest);
            this.panNtTestType.Controls.Add(this.btnNtTtSmokeTest);
            this.panNtTestType.Controls.Add(this.btnNtTtCombo);
            this.panNtTestType.Location = new System.Drawing.Point(150, 40);
            this.panNtTestType.Name = "panNtTestType";
            this.panNtTestType.Size = new System.Drawing.Size(600, 260);
            this.panNtTestType.TabIndex = 0;
            // 
            // lblNtTestTypeTitle
            // 
            this.lblNtTestTypeTitle.AutoSize = true;
            this.lblNtTestTypeTitle.Location = new System.Drawing.Point(10, 10);
            this.lblNtTestTypeTitle.Name = "lblNtTestTypeTitle";
            this.lblNtTestTypeTitle.TabIndex = 0;
            this.lblNtTestTypeTitle.Text = "Select the test type:";
            // 
            // btnNtTtGasTest
            // 
            this.btnNtTtGasTest.Location = new System.Drawing.Point(10, 50);
            this.btnNtTtGasTest.Name = "btnNtTtGasTest";
            this.btnNtTtGasTest.Size = new System.Drawing.Size(180, 120);
            this.btnNtTtGasTest.TabIndex = 1;
            this.btnNtTtGasTest.Text = "Gas Test";
            this.btnNtTtGasTest.UseVisualStyleBackColor = true;
            // 
            // btnNtTtSmokeTest
            // 
            this.btnNtTtSmokeTest.Location = new System.Drawing.Point(200, 50);
            this.btnNtTtSmokeTest.Name = "btnNtTtSmokeTest";
            this.btnNtTtSmokeTest.Size = new System.Drawing.Size(180, 120);
            this.btnNtTtSmokeTest.TabIndex = 2;
            this.btnNtTtSmokeTest.Text = "Smoke Test";
            this.btnNtTtSmokeTest.UseVisualStyleBackColor = true;
            // 
            // btnNtTtCombo
            // 
            this.btnNtTtCombo.Location = new System.Drawing.Point(390, 50);
            this.btnNtTtCombo.Name = "btnNtTtCombo";
            this.btnNtTtCombo.Size = new System.Drawing.Size(180, 120);
            this.btnNtTtCombo.TabIndex = 3;
            this.btnNtTtCombo.Text = "Gas + Smoke Test";
            this.btnNtTtCombo.UseVisualStyleBackColor = true;
            // 
            // panNtNewRepeat
            // 
            this.panNtNewRepeat.Controls.Add(this.lblNtNewRepeatTitle);
            this.panNtNewRepeat.Controls.Add(this.btnNtNrStartNew);
            this.panNtNewRepeat.Controls.Add(this.btnNtNrRepeat);
            this.panNtNewRepeat.Location = new System.Drawing.Point(150, 40);
            this.panNtNewRepeat.Name = "panNtNewRepeat";
            this.panNtNewRepeat.Size = new System.Drawing.Size(600, 260);
            this.panNtNewRepeat.TabIndex = 0;
            // 
            // lblNtNewRepeatTitle
            // 
            this.lblNtNewRepeatTitle.AutoSize = true;
            this.lblNtNewRepeatTitle.Location = new System.Drawing.Point(10, 10);
            this.lblNtNewRepeatTitle.Name = "lblNtNewRepeatTitle";
            this.lblNtNewRepeatTitle.TabIndex = 0;
            this.lblNtNewRepeatTitle.Text = "Start a new test or repeat the last one:";
            // 
            // btnNtNrStartNew
            // 
            this.btnNtNrStartNew.Location = new System.Drawing.Point(10, 50);
            this.btnNtNrStartNew.Name = "btnNtNrStartNew";
            this.btnNtNrStartNew.Size = new System.Drawing.Size(180, 120);
            this.btnNtNrStartNew.TabIndex = 1;
            this.btnNtNrStartNew.Text = "New Test";
            this.btnNtNrStartNew.UseVisualStyleBackColor = true;
            // 
            // btnNtNrRepeat
            // 
            this.btnNtNrRepeat.Location = new System.Drawing.Point(200, 50);
            this.btnNtNrRepeat.Name = "btnNtNrRepeat";
            this.btnNtNrRepeat.Size = new System.Drawing.Size(180, 120);
            this.btnNtNrRepeat.TabIndex = 2;
            this.btnNtNrRepeat.Text = "Repeat Last Test";
            this.btnNtNrRepeat.UseVisualStyleBackColor = true;
            // 
            // panNtLocalOrMTS
            // 
            this.panNtLocalOrMTS.Controls.Add(this.lblNtLocalOrMTSTitle);
            this.panNtLocalOrMTS.Controls.Add(this.btnNtLmLocal);
            this.panNtLocalOrMTS.Controls.Add(this.btnNtLmMTS);
            this.panNtLocalOrMTS.Location = new System.Drawing.Point(150, 40);
            this.panNtLocalOrMTS.Name = "panNtLocalOrMTS";
            this.panNtLocalOrMTS.Size = new System.Drawing.Size(600, 260);
            this.panNtLocalOrMTS.TabIndex = 0;
            // 
            // lblNtLocalOrMTSTitle
            // 
            this.lblNtLocalOrMTSTitle.AutoSize = true;
            this.lblNtLocalOrMTSTitle.Location = new System.Drawing.Point(10, 10);
            this.lblNtLocalOrMTSTitle.Name = "lblNtLocalOrMTSTitle";
            this.lblNtLocalOrMTSTitle.TabIndex = 0;
            this.lblNtLocalOrMTSTitle.Text = "Vehicle details from:";
            // 
            // btnNtLmLocal
            // 
            this.btnNtLmLocal.Location = new System.Drawing.Point(10, 50);
            this.btnNtLmLocal.Name = "btnNtLmLocal";
            this.btnNtLmLocal.Size = new System.Drawing.Size(180, 120);
            this.btnNtLmLocal.TabIndex = 1;
            this.btnNtLmLocal.Text = "Enter Locally";
            this.btnNtLmLocal.UseVisualStyleBackColor = true;
            // 
            // btnNtLmMTS
            // 
            this.btnNtLmMTS.Location = new System.Drawing.Point(200, 50);
            this.btnNtLmMTS.Name = "btnNtLmMTS";
            this.btnNtLmMTS.Size = new System.Drawing.Size(180, 120);
            this.btnNtLmMTS.TabIndex = 2;
            this.btnNtLmMTS.Text = "MTS";
            this.btnNtLmMTS.UseVisualStyleBackColor = true;
            // 
            // panNtVehType
            // 
            this.panNtVehType.Controls.Add(this.labelNtVtExaminer);
            this.panNtVehType.Controls.Add(this.cbNtVtExaminer);
            this.panNtVehType.Controls.Add(this.btnNtVtCar);
            this.panNtVehType.Controls.Add(this.btnNtVtTruck);
            this.panNtVehType.Location = new System.Drawing.Point(150, 40);
            this.panNtVehType.Name = "panNtVehType";
            this.panNtVehType.Size = new System.Drawing.Size(600, 260);
            this.panNtVehType.TabIndex = 0;
            // 
            // labelNtVtExaminer
            // 
            this.labelNtVtExaminer.AutoSize = true;
            this.labelNtVtExaminer.Location = new System.Drawing.Point(10, 14);
            this.labelNtVtExaminer.Name = "labelNtVtExaminer";
            this.labelNtVtExaminer.TabIndex = 0;
            this.labelNtVtExaminer.Text = "Examiner:";
            // 
            // cbNtVtExaminer
            // 
            this.cbNtVtExaminer.FormattingEnabled = true;
            this.cbNtVtExaminer.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbNtVtExaminer.Location = new System.Drawing.Point(100, 10);
            this.cbNtVtExaminer.Name = "cbNtVtExaminer";
            this.cbNtVtExaminer.Size = new System.Drawing.Size(300, 24);
            this.cbNtVtExaminer.TabIndex = 1;
            // 
            // btnNtVtCar
            // 
            this.btnNtVtCar.Location = new System.Drawing.Point(10, 60);
            this.btnNtVtCar.Name = "btnNtVtCar";
            this.btnNtVtCar.Size = new System.Drawing.Size(180, 120);
            this.btnNtVtCar.TabIndex = 2;
            this.btnNtVtCar.Text = "Car / Light Vehicle";
            this.btnNtVtCar.UseVisualStyleBackColor = true;
            // 
            // btnNtVtTruck
            // 
            this.btnNtVtTruck.Location = new System.Drawing.Point(200, 60);
            this.btnNtVtTruck.Name = "btnNtVtTruck";
            this.btnNtVtTruck.Size = new System.Drawing.Size(180, 120);
            this.btnNtVtTruck.TabIndex = 3;
            this.btnNtVtTruck.Text = "Truck / Heavy Vehicle";
            this.btnNtVtTruck.UseVisualStyleBackColor = true;
            // 
            // panNtFuelType
            // 
            this.panNtFuelType.Controls.Add(this.lblNtFuelTypeTitle);
            this.panNtFuelType.Controls.Add(this.btnNtFtPetrol);
            this.panNtFuelType.Controls.Add(this.btnNtFtDiesel);
            this.panNtFuelType.Controls.Add(this.btnNtFtLPG);
            this.panNtFuelType.Controls.Add(this.btnNtFtCNG);
            this.panNtFuelType.Location = new System.Drawing.Point(150, 40);
            this.panNtFuelType.Name = "panNtFuelType";
            this.panNtFuelType.Size = new System.Drawing.Size(600, 260);
            this.panNtFuelType.TabIndex = 0;
            // 
            // lblNtFuelTypeTitle
            // 
            this.lblNtFuelTypeTitle.AutoSize = true;
            this.lblNtFuelTypeTitle.Location = new System.Drawing.Point(10, 10);
            this.lblNtFuelTypeTitle.Name = "lblNtFuelTypeTitle";
            this.lblNtFuelTypeTitle.TabIndex = 0;
            this.lblNtFuelTypeTitle.Text = "Select the fuel type:";
            // 
            // btnNtFtPetrol
            // 
            this.btnNtFtPetrol.Location = new System.Drawing.Point(10, 50);
            this.btnNtFtPetrol.Name = "btnNtFtPetrol";
            this.btnNtFtPetrol.Size = new System.Drawing.Size(135, 120);
            this.btnNtFtPetrol.TabIndex = 1;
            this.btnNtFtPetrol.Text = "Petrol";
            this.btnNtFtPetrol.UseVisualStyleBackColor = true;
            // 
            // btnNtFtDiesel
            // 
            this.btnNtFtDiesel.Location = new System.Drawing.Point(155, 50);
            this.btnNtFtDiesel.Name = "btnNtFtDiesel";
            this.btnNtFtDiesel.Size = new System.Drawing.Size(135, 120);
            this.btnNtFtDiesel.TabIndex = 2;
            this.btnNtFtDiesel.Text = "Diesel";
            this.btnNtFtDiesel.UseVisualStyleBackColor = true;
            // 
            // btnNtFtLPG
            // 
            this.btnNtFtLPG.Location = new System.Drawing.Point(300, 50);
            this.btnNtFtLPG.Name = "btnNtFtLPG";
            this.btnNtFtLPG.Size = new System.Drawing.Size(135, 120);
            this.btnNtFtLPG.TabIndex = 3;
            this.btnNtFtLPG.Text = "LPG";
            this.btnNtFtLPG.UseVisualStyleBackColor = true;
            // 
            // btnNtFtCNG
            // 
            this.btnNtFtCNG.Location = new System.Drawing.Point(445, 50);
            this.btnNtFtCNG.Name = "btnNtFtCNG";
            this.btnNtFtCNG.Size = new System.Drawing.Size(135, 120);
            this.btnNtFtCNG.TabIndex = 4;
            this.btnNtFtCNG.Text = "CNG";
            this.btnNtFtCNG.UseVisualStyleBackColor = true;
            // 
            // panNtRpmType
            // 
            this.panNtRpmType.Controls.Add(this.lblNtRpmTypeTitle);
            this.panNtRpmType.Controls.Add(this.btnNtRtInductive);
            this.panNtRpmType.Controls.Add(this.btnNtRtBatt);
            this.panNtRpmType.Controls.Add(this.btnNtRtAccel);
            this.panNtRpmType.Controls.Add(this.btnNtRtObd);
            this.panNtRpmType.Controls.Add(this.btnNtRtManual);
            this.panNtRpmType.Location = new System.Drawing.Point(150, 40);
            this.panNtRpmType.Name = "panNtRpmType";
            this.panNtRpmType.Size = new System.Drawing.Size(600, 260);
            this.panNtRpmType.TabIndex = 0;
            // 
            // lblNtRpmTypeTitle
            // 
            this.lblNtRpmTypeTitle.AutoSize = true;
            this.lblNtRpmTypeTitle.Location = new System.Drawing.Point(10, 10);
            this.lblNtRpmTypeTitle.Name = "lblNtRpmTypeTitle";
            this.lblNtRpmTypeTitle.TabIndex = 0;
            this.lblNtRpmTypeTitle.Text = "Select the RPM source:";
            // 
            // btnNtRtInductive
            // 
            this.btnNtRtInductive.Location = new System.Drawing.Point(10, 50);
            this.btnNtRtInductive.Name = "btnNtRtInductive";
            this.btnNtRtInductive.Size = new System.Drawing.Size(108, 120);
            this.btnNtRtInductive.TabIndex = 1;
            this.btnNtRtInductive.Text = "Inductive";
            this.btnNtRtInductive.UseVisualStyleBackColor = true;
            // 
            // btnNtRtBatt
            // 
            this.btnNtRtBatt.Location = new System.Drawing.Point(128, 50);
            this.btnNtRtBatt.Name = "btnNtRtBatt";
            this.btnNtRtBatt.Size = new System.Drawing.Size(108, 120);
            this.btnNtRtBatt.TabIndex = 2;
            this.btnNtRtBatt.Text = "Battery";
            this.btnNtRtBatt.UseVisualStyleBackColor = true;
            // 
            // btnNtRtAccel
            // 
            this.btnNtRtAccel.Location = new System.Drawing.Point(246, 50);
            this.btnNtRtAccel.Name = "btnNtRtAccel";
            this.btnNtRtAccel.Size = new System.Drawing.Size(108, 120);
            this.btnNtRtAccel.TabIndex = 3;
            this.btnNtRtAccel.Text = "Accelerometer";
            this.btnNtRtAccel.UseVisualStyleBackColor = true;
            // 
            // btnNtRtObd
            // 
            this.btnNtRtObd.Location = new System.Drawing.Point(364, 50);
            this.btnNtRtObd.Name = "btnNtRtObd";
            this.btnNtRtObd.Size = new System.Drawing.Size(108, 120);
            this.btnNtRtObd.TabIndex = 4;
            this.btnNtRtObd.Text = "OBD";
            this.btnNtRtObd.UseVisualStyleBackColor = true;
            // 
            // btnNtRtManual
            // 
            this.btnNtRtManual.Location = new System.Drawing.Point(482, 50);
            this.btnNtRtManual.Name = "btnNtRtManual";
            this.btnNtRtManual.Size = new System.Drawing.Size(108, 120);
            this.btnNtRtManual.TabIndex = 5;
            this.btnNtRtManual.Text = "Manual";
            this.btnNtRtManual.UseVisualStyleBackColor = true;
            // 
            // panNtEngType
            // 
            this.panNtEngType.Controls.Add(this.lblNtEngTypeTitle);
            this.panNtEngType.Controls.Add(this.btnNtEtNonturbo);
            this.panNtEngType.Controls.Add(this.btnNtEtTurbo);
            this.panNtEngType.Location = new System.Drawing.Point(150, 40);
            this.panNtEngType.Name = "panNtEngType";
            this.panNtEngType.Size = new System.Drawing.Size(600, 260);
            this.panNtEngType.TabIndex = 0;
            // 
            // lblNtEngTypeTitle
            // 
            this.lblNtEngTypeTitle.AutoSize = true;
            this.lblNtEngTypeTitle.Location = new System.Drawing.Point(10, 10);
            this.lblNtEngTypeTitle.Name = "lblNtEngTypeTitle";
            this.lblNtEngTypeTitle.TabIndex = 0;
            this.lblNtEngTypeTitle.Text = "Select the engine type:";
            // 
            // btnNtEtNonturbo
            // 
            this.btnNtEtNonturbo.Location = new System.Drawing.Point(10, 50);
            this.btnNtEtNonturbo.Name = "btnNtEtNonturbo";
            this.btnNtEtNonturbo.Size = new System.Drawing.Size(180, 120);
            this.btnNtEtNonturbo.TabIndex = 1;
            this.btnNtEtNonturbo.Text = "Non-Turbo";
            this.btnNtEtNonturbo.UseVisualStyleBackColor = true;
            // 
            // btnNtEtTurbo
            // 
            this.btnNtEtTurbo.Location = new System.Drawing.Point(200, 50);
            this.btnNtEtTurbo.Name = "btnNtEtTurbo";
            this.btnNtEtTurbo.Size = new System.Drawing.Size(180, 120);
            this.btnNtEtTurbo.TabIndex = 2;
            this.btnNtEtTurbo.Text = "Turbo";
            this.btnNtEtTurbo.UseVisualStyleBackColor = true;
            // 
            // lblNtVdRego
            // 
            this.lblNtVdRego.AutoSize = true;
            this.lblNtVdRego.Location = new System.Drawing.Point(10, 16);
            this.lblNtVdRego.Name = "lblNtVdRego";
            this.lblNtVdRego.TabIndex = 0;
            this.lblNtVdRego.Text = "Vehicle Reg. No (VRN)";
            // 
            // txtNtVdRego
            // 
            this.txtNtVdRego.Location = new System.Drawing.Point(170, 12);
            this.txtNtVdRego.Name = "txtNtVdRego";
            this.txtNtVdRego.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper;
            this.txtNtVdRego.Size = new System.Drawing.Size(220, 24);
            this.txtNtVdRego.TabIndex = 1;
            // 
            // labelNtVdVin
            // 
            this.labelNtVdVin.AutoSize = true;
            this.labelNtVdVin.Location = new System.Drawing.Point(10, 46);
            this.labelNtVdVin.Name = "labelNtVdVin";
            this.labelNtVdVin.TabIndex = 2;
            this.labelNtVdVin.Text = "VIN";
            // 
            // txtNtVdVin
            // 
            this.txtNtVdVin.Location = new System.Drawing.Point(170, 42);
            this.txtNtVdVin.Name = "txtNtVdVin";
            this.txtNtVdVin.Size = new System.Drawing.Size(220, 24);
            this.txtNtVdVin.TabIndex = 3;
            // 
            // labelNtVdCustomer
            // 
            this.labelNtVdCustomer.AutoSize = true;
            this.labelNtVdCustomer.Location = new System.Drawing.Point(10, 76);
            this.labelNtVdCustomer.Name = "labelNtVdCustomer";
            this.labelNtVdCustomer.TabIndex = 4;
            this.labelNtVdCustomer.Text = "Customer";
            // 
            // txtNtVdCustomer
            // 
            this.txtNtVdCustomer.Location = new System.Drawing.Point(170, 72);
            this.txtNtVdCustomer.Name = "txtNtVdCustomer";
            this.txtNtVdCustomer.Size = new System.Drawing.Size(220, 24);
            this.txtNtVdCustomer.TabIndex = 5;
            // 
            // labelNtVdYear
            // 
            this.labelNtVdYear.AutoSize = true;
            this.labelNtVdYear.Location = new System.Drawing.Point(10, 106);
            this.labelNtVdYear.Name = "labelNtVdYear";
            this.labelNtVdYear.TabIndex = 6;
            this.labelNtVdYear.Text = "Year";
            // 
            // cbNtVdYear
            // 
            this.cbNtVdYear.FormattingEnabled = true;
            this.cbNtVdYear.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbNtVdYear.Location = new System.Drawing.Point(170, 102);
            this.cbNtVdYear.Name = "cbNtVdYear";
            this.cbNtVdYear.Size = new System.Drawing.Size(220, 24);
            this.cbNtVdYear.TabIndex = 7;
            // 
            // labelNtVdMonth
            // 
            this.labelNtVdMonth.AutoSize = true;
            this.labelNtVdMonth.Location = new System.Drawing.Point(10, 136);
            this.labelNtVdMonth.Name = "labelNtVdMonth";
            this.labelNtVdMonth.TabIndex = 8;
            this.labelNtVdMonth.Text = "Month";
            // 
            // cbNtVdMonth
            // 
            this.cbNtVdMonth.FormattingEnabled = true;
            this.cbNtVdMonth.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbNtVdMonth.Items.AddRange(new object[] {
                        "January",
                        "February",
                        "March",
                        "April",
                        "May",
                        "June",
                        "July",
                        "August",
                        "September",
                        "October",
                        "November",
                        "December"});
            this.cbNtVdMonth.Location = new System.Drawing.Point(170, 132);
            this.cbNtVdMonth.Name = "cbNtVdMonth";
            this.cbNtVdMonth.Size = new System.Drawing.Size(220, 24);
            this.cbNtVdMonth.TabIndex = 9;
            // 
            // labelNtVdMake
            // 
            this.labelNtVdMake.AutoSize = true;
            this.labelNtVdMake.Location = new System.Drawing.Point(10, 166);
            this.labelNtVdMake.Name = "labelNtVdMake";
            this.labelNtVdMake.TabIndex = 10;
            this.labelNtVdMake.Text = "Make";
            // 
            // cbNtVdMake
            // 
            this.cbNtVdMake.FormattingEnabled = true;
            this.cbNtVdMake.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbNtVdMake.Location = new System.Drawing.Point(170, 162);
            this.cbNtVdMake.Name = "cbNtVdMake";
            this.cbNtVdMake.Size = new System.Drawing.Size(220, 24);
            this.cbNtVdMake.TabIndex = 11;
            // 
            // labelNtVdModel
            // 
            this.labelNtVdModel.AutoSize = true;
            this.labelNtVdModel.Location = new System.Drawing.Point(10, 196);
            this.labelNtVdModel.Name = "labelNtVdModel";
            this.labelNtVdModel.TabIndex = 12;
            this.labelNtVdModel.Text = "Model";
            // 
            // cbNtVdModel
            // 
            this.cbNtVdModel.FormattingEnabled = true;
            this.cbNtVdModel.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbNtVdModel.Location = new System.Drawing.Point(170, 192);
            this.cbNtVdModel.Name = "cbNtVdModel";
            this.cbNtVdModel.Size = new System.Drawing.Size(220, 24);
            this.cbNtVdModel.TabIndex = 13;
            // 
            // labelNtVdSeries
            // 
            this.labelNtVdSeries.AutoSize = true;
            this.labelNtVdSeries.Location = new System.Drawing.Point(10, 226);
            this.labelNtVdSeries.Name = "labelNtVdSeries";
            this.labelNtVdSeries.TabIndex = 14;
            this.labelNtVdSeries.Text = "Series";
            // 
            // cbNtVdSeries
            // 
            this.cbNtVdSeries.FormattingEnabled = true;
            this.cbNtVdSeries.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbNtVdSeries.Location = new System.Drawing.Point(170, 222);
            this.cbNtVdSeries.Name = "cbNtVdSeries";
            this.cbNtVdSeries.Size = new System.Drawing.Size(220, 24);
            this.cbNtVdSeries.TabIndex = 15;
            // 
            // labelNtVdBody
            // 
            this.labelNtVdBody.AutoSize = true;
            this.labelNtVdBody.Location = new System.Drawing.Point(10, 256);
            this.labelNtVdBody.Name = "labelNtVdBody";
            this.labelNtVdBody.TabIndex = 16;
            this.labelNtVdBody.Text = "Body";
            // 
            // cbNtVdBody
            // 
            this.cbNtVdBody.FormattingEnabled = true;
            this.cbNtVdBody.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDown;
            this.cbNtVdBody.Items.AddRange(new object[] {
                        "Sedan",
                        "Hatchback",
                        "Wagon",
                        "Coupe",
                        "Convertible",
                        "Utility",
                        "Van",
                        "SUV",
                        "Truck",
                        "Bus"});
            this.cbNtVdBody.Location = new System.Drawing.Point(170, 252);
            this.cbNtVdBody.Name = "cbNtVdBody";
            this.cbNtVdBody.Size = new System.Drawing.Size(220, 24);
            this.cbNtVdBody.TabIndex = 17;
            // 
            // labelNtVdColor
            // 
            this.labelNtVdColor.AutoSize = true;
            this.labelNtVdColor.Location = new System.Drawing.Point(10, 286);
            this.labelNtVdColor.Name = "labelNtVdColor";
            this.labelNtVdColor.TabIndex = 18;
            this.labelNtVdColor.Text = "Colour";
            // 
            // cbNtVdColor
            // 
            this.cbNtVdColor.FormattingEnabled = true;
            this.cbNtVdColor.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDown;
            this.cbNtVdColor.Items.AddRange(new object[] {
                        "White",
                        "Black",
                        "Silver",
                        "Grey",
                        "Red",
                        "Blue",
                        "Green",
                        "Yellow",
                        "Other"});
            this.cbNtVdColor.Location = new System.Drawing.Point(170, 282);
            this.cbNtVdColor.Name = "cbNtVdColor";
            this.cbNtVdColor.Size = new System.Drawing.Size(220, 24);
            this.cbNtVdColor.TabIndex = 19;
            // 
            // labelNtVdEngineL
            // 
            this.labelNtVdEngineL.AutoSize = true;
            this.labelNtVdEngineL.Location = new System.Drawing.Point(10, 316);
            this.labelNtVdEngineL.Name = "labelNtVdEngineL";
            this.labelNtVdEngineL.TabIndex = 20;
            this.labelNtVdEngineL.Text = "Engine size (L)";
            // 
            // txtNtVdEngineL
            // 
            this.txtNtVdEngineL.Location = new System.Drawing.Point(170, 312);
            this.txtNtVdEngineL.Name = "txtNtVdEngineL";
            this.txtNtVdEngineL.Size = new System.Drawing.Size(220, 24);
            this.txtNtVdEngineL.TabIndex = 21;
            // 
            // labelNtVdOdo
            // 
            this.labelNtVdOdo.AutoSize = true;
            this.labelNtVdOdo.Location = new System.Drawing.Point(10, 346);
            this.labelNtVdOdo.Name = "labelNtVdOdo";
            this.labelNtVdOdo.TabIndex = 22;
            this.labelNtVdOdo.Text = "Odometer";
            // 
            // txtNtVdOdo
            // 
            this.txtNtVdOdo.Location = new System.Drawing.Point(170, 342);
            this.txtNtVdOdo.Name = "txtNtVdOdo";
            this.txtNtVdOdo.Size = new System.Drawing.Size(120, 24);
            this.txtNtVdOdo.TabIndex = 23;
            // 
            // cbNtVdOdoType
            // 
            this.cbNtVdOdoType.FormattingEnabled = true;
            this.cbNtVdOdoType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbNtVdOdoType.Location = new System.Drawing.Point(296, 342);
            this.cbNtVdOdoType.Name = "cbNtVdOdoType";
            this.cbNtVdOdoType.Size = new System.Drawing.Size(94, 24);
            this.cbNtVdOdoType.TabIndex = 24;
            // 
            // labelNtVdCylinders
            // 
            this.labelNtVdCylinders.AutoSize = true;
            this.labelNtVdCylinders.Location = new System.Drawing.Point(10, 376);
            this.labelNtVdCylinders.Name = "labelNtVdCylinders";
            this.labelNtVdCylinders.TabIndex = 25;
            this.labelNtVdCylinders.Text = "Cylinders";
            // 
            // cbNtVdCylinders
            // 
            this.cbNtVdCylinders.FormattingEnabled = true;
            this.cbNtVdCylinders.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbNtVdCylinders.Items.AddRange(new object[] {
                        "-",
                        "1",
                        "2",
                        "3",
                        "4",
                        "5",
                        "6",
                        "7",
                        "8",
                        "9",
                        "10"});
            this.cbNtVdCylinders.Location = new System.Drawing.Point(170, 372);
            this.cbNtVdCylinders.Name = "cbNtVdCylinders";
            this.cbNtVdCylinders.Size = new System.Drawing.Size(220, 24);
            this.cbNtVdCylinders.TabIndex = 26;
            // 
            // chkNtVdCorrelation
            // 
            this.chkNtVdCorrelation.Location = new System.Drawing.Point(170, 402);
            this.chkNtVdCorrelation.Name = "chkNtVdCorrelation";
            this.chkNtVdCorrelation.Size = new System.Drawing.Size(220, 24);
            this.chkNtVdCorrelation.TabIndex = 27;
            this.chkNtVdCorrelation.Text = "Correlation test";
            this.chkNtVdCorrelation.UseVisualStyleBackColor = true;
            // 
            // pbNtVdWebcam
            // 
            this.pbNtVdWebcam.Location = new System.Drawing.Point(420, 12);
            this.pbNtVdWebcam.Name = "pbNtVdWebcam";
            this.pbNtVdWebcam.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.pbNtVdWebcam.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom;
            this.pbNtVdWebcam.Size = new System.Drawing.Size(320, 240);
            this.pbNtVdWebcam.TabStop = false;
            // 
            // label112
            // 
            this.label112.AutoSize = true;
            this.label112.Location = new System.Drawing.Point(420, 256);
            this.label112.Name = "label112";
            this.label112.TabIndex = 28;
            this.label112.Text = "Webcam";
            // 
            // lnkNtVdShowLimits
            // 
            this.lnkNtVdShowLimits.AutoSize = true;
            this.lnkNtVdShowLimits.Location = new System.Drawing.Point(420, 286);
            this.lnkNtVdShowLimits.Name = "lnkNtVdShowLimits";
            this.lnkNtVdShowLimits.TabIndex = 29;
            this.lnkNtVdShowLimits.Text = "Show limits";
            this.lnkNtVdShowLimits.TabStop = true;
            // 
            // labelMfgPlate
            // 
            this.labelMfgPlate.AutoSize = true;
            this.labelMfgPlate.Location = new System.Drawing.Point(420, 318);
            this.labelMfgPlate.Name = "labelMfgPlate";
            this.labelMfgPlate.TabIndex = 30;
            this.labelMfgPlate.Text = "Manufacturer's plate:";
            // 
            // cbMfgPlate
            // 
            this.cbMfgPlate.Location = new System.Drawing.Point(580, 314);
            this.cbMfgPlate.Name = "cbMfgPlate";
            this.cbMfgPlate.Size = new System.Drawing.Size(160, 24);
            this.cbMfgPlate.TabIndex = 31;
            this.cbMfgPlate.Text = "Available";
            this.cbMfgPlate.UseVisualStyleBackColor = true;
            // 
            // labelMfgPlateValue
            // 
            this.labelMfgPlateValue.AutoSize = true;
            this.labelMfgPlateValue.Location = new System.Drawing.Point(420, 348);
            this.labelMfgPlateValue.Name = "labelMfgPlateValue";
            this.labelMfgPlateValue.TabIndex = 32;
            this.labelMfgPlateValue.Text = "Plate value:";
            // 
            // txtMfgPlateValue
            // 
            this.txtMfgPlateValue.Location = new System.Drawing.Point(580, 344);
            this.txtMfgPlateValue.Name = "txtMfgPlateValue";
            this.txtMfgPlateValue.Size = new System.Drawing.Size(100, 24);
            this.txtMfgPlateValue.TabIndex = 33;
            // 
            // labelPrintOutMsg
            // 
            this.labelPrintOutMsg.AutoSize = true;
            this.labelPrintOutMsg.Location = new System.Drawing.Point(420, 378);
            this.labelPrintOutMsg.Name = "labelPrintOutMsg";
            this.labelPrintOutMsg.TabIndex = 34;
            this.labelPrintOutMsg.Text = "Print-out message:";
            // 
            // cbPrintOutMsg
            // 
            this.cbPrintOutMsg.FormattingEnabled = true;
            this.cbPrintOutMsg.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbPrintOutMsg.Items.AddRange(new object[] {
                        "No plate value - default limit applied",
                        "Plate illegible - default limit applied",
                        "Plate missing - default limit applied"});
            this.cbPrintOutMsg.Location = new System.Drawing.Point(580, 374);
            this.cbPrintOutMsg.Name = "cbPrintOutMsg";
            this.cbPrintOutMsg.Size = new System.Drawing.Size(300, 24);
            this.cbPrintOutMsg.TabIndex = 35;
            // 
            // btnVhDetailsClear
            // 
            this.btnVhDetailsClear.Location = new System.Drawing.Point(10, 450);
            this.btnVhDetailsClear.Name = "btnVhDetailsClear";
            this.btnVhDetailsClear.Size = new System.Drawing.Size(120, 40);
            this.btnVhDetailsClear.TabIndex = 36;
            this.btnVhDetailsClear.Text = "Clear";
            this.btnVhDetailsClear.UseVisualStyleBackColor = true;
            // 
            // btnNtVdBegin
            // 
            this.btnNtVdBegin.Location = new System.Drawing.Point(620, 450);
            this.btnNtVdBegin.Name = "btnNtVdBegin";
            this.btnNtVdBegin.Size = new System.Drawing.Size(150, 40);
            this.btnNtVdBegin.TabIndex = 37;
            this.btnNtVdBegin.Text = "Begin Test";
            this.btnNtVdBegin.UseVisualStyleBackColor = true;
            // 
            // lTestProcInstruction
            // 
            this.lTestProcInstruction.Font = new System.Drawing.Font("Microsoft Sans Serif", 14F, System.Drawing.FontStyle.Bold);
            this.lTestProcInstruction.Location = new System.Drawing.Point(10, 10);
            this.lTestProcInstruction.Name = "lTestProcInstruction";
            this.lTestProcInstruction.Size = new System.Drawing.Size(700, 90);
            this.lTestProcInstruction.TabIndex = 0;
            this.lTestProcInstruction.Text = "";
            // 
            // lTestProcCountDown
            // 
            this.lTestProcCountDown.Font = new System.Drawing.Font("Microsoft Sans Serif", 24F, System.Drawing.FontStyle.Bold);
            this.lTestProcCountDown.Location = new System.Drawing.Point(720, 10);
            this.lTestProcCountDown.Name = "lTestProcCountDown";
            this.lTestProcCountDown.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            this.lTestProcCountDown.Size = new System.Drawing.Size(160, 90);
            this.lTestProcCountDown.TabIndex = 1;
            this.lTestProcCountDown.Text = "";
            // 
            // lbTestProcOverview
            // 
            this.lbTestProcOverview.Location = new System.Drawing.Point(10, 110);
            this.lbTestProcOverview.Name = "lbTestProcOverview";
            this.lbTestProcOverview.Size = new System.Drawing.Size(250, 400);
            this.lbTestProcOverview.TabIndex = 2;
            // 
            // panTestProcGraphs
            // 
            this.panTestProcGraphs.Location = new System.Drawing.Point(270, 110);
            this.panTestProcGraphs.Name = "panTestProcGraphs";
            this.panTestProcGraphs.Size = new System.Drawing.Size(610, 400);
            this.panTestProcGraphs.TabIndex = 3;
            // 
            // panTestProcSmokeData
            // 
            this.panTestProcSmokeData.Location = new System.Drawing.Point(270, 110);
            this.panTestProcSmokeData.Name = "panTestProcSmokeData";
            this.panTestProcSmokeData.Visible = false;
            this.panTestProcSmokeData.Size = new System.Drawing.Size(610, 400);
            this.panTestProcSmokeData.TabIndex = 4;
            // 
            // wbRptView
            // 
            this.wbRptView.Location = new System.Drawing.Point(0, 0);
            this.wbRptView.MinimumSize = new System.Drawing.Size(20, 20);
            this.wbRptView.Name = "wbRptView";
            this.wbRptView.Size = new System.Drawing.Size(900, 570);
            this.wbRptView.TabIndex = 0;
            // 
            // zgRptGasBar
            // 
            this.zgRptGasBar.Location = new System.Drawing.Point(0, 0);
            this.zgRptGasBar.Name = "zgRptGasBar";
            this.zgRptGasBar.Visible = false;
            this.zgRptGasBar.Size = new System.Drawing.Size(132, 200);
            this.zgRptGasBar.TabIndex = 1;
            // 
            // zgRptSmokeGraph
            // 
            this.zgRptSmokeGraph.Location = new System.Drawing.Point(0, 0);
            this.zgRptSmokeGraph.Name = "zgRptSmokeGraph";
            this.zgRptSmokeGraph.Visible = false;
            this.zgRptSmokeGraph.Size = new System.Drawing.Size(800, 229);
            this.zgRptSmokeGraph.TabIndex = 2;
            // 
            // pbRptSnap
            // 
            this.pbRptSnap.Location = new System.Drawing.Point(0, 0);
            this.pbRptSnap.Name = "pbRptSnap";
            this.pbRptSnap.Visible = false;
            this.pbRptSnap.Size = new System.Drawing.Size(300, 200);
            this.pbRptSnap.TabStop = false;
            // 
            // panIdxMain
            // 
            this.panIdxMain.Controls.Add(this.panIdxFilter);
            this.panIdxMain.Controls.Add(this.lvIdxReports);
            this.panIdxMain.Controls.Add(this.panIdxBottom);
            this.panIdxMain.Location = new System.Drawing.Point(0, 0);
            this.panIdxMain.Name = "panIdxMain";
            this.panIdxMain.Size = new System.Drawing.Size(900, 600);
            this.panIdxMain.TabIndex = 0;
            // 
            // panIdxFilter
            // 
            this.panIdxFilter.Controls.Add(this.labelIdxRego);
            this.panIdxFilter.Controls.Add(this.txtIdxFilterRego);
            this.panIdxFilter.Controls.Add(this.labelIdxCustomer);
            this.panIdxFilter.Controls.Add(this.txtIdxFilterCustomer);
            this.panIdxFilter.Controls.Add(this.labelIdxFrom);
            this.panIdxFilter.Controls.Add(this.dateIdxFilterFrom);
            this.panIdxFilter.Controls.Add(this.labelIdxTo);
            this.panIdxFilter.Controls.Add(this.dateIdxFilterTo);
            this.panIdxFilter.Controls.Add(this.btnIdxFilter);
            this.panIdxFilter.Controls.Add(this.btnIdxClear);
            this.panIdxFilter.Controls.Add(this.labelIdxTotal);
            this.panIdxFilter.Controls.Add(this.lblIdxTotalTests);
            this.panIdxFilter.Location = new System.Drawing.Point(0, 0);
            this.panIdxFilter.Name = "panIdxFilter";
            this.panIdxFilter.Size = new System.Drawing.Size(900, 80);
            this.panIdxFilter.TabIndex = 0;
            // 
            // labelIdxRego
            // 
            this.labelIdxRego.AutoSize = true;
            this.labelIdxRego.Location = new System.Drawing.Point(10, 12);
            this.labelIdxRego.Name = "labelIdxRego";
            this.labelIdxRego.TabIndex = 0;
            this.labelIdxRego.Text = "Rego:";
            // 
            // txtIdxFilterRego
            // 
            this.txtIdxFilterRego.Location = new System.Drawing.Point(70, 8);
            this.txtIdxFilterRego.Name = "txtIdxFilterRego";
            this.txtIdxFilterRego.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper;
            this.txtIdxFilterRego.Size = new System.Drawing.Size(120, 24);
            this.txtIdxFilterRego.TabIndex = 1;
            // 
            // labelIdxCustomer
            // 
            this.labelIdxCustomer.AutoSize = true;
            this.labelIdxCustomer.Location = new System.Drawing.Point(200, 12);
            this.labelIdxCustomer.Name = "labelIdxCustomer";
            this.labelIdxCustomer.TabIndex = 2;
            this.labelIdxCustomer.Text = "Customer:";
            // 
            // txtIdxFilterCustomer
            // 
            this.txtIdxFilterCustomer.Location = new System.Drawing.Point(270, 8);
            this.txtIdxFilterCustomer.Name = "txtIdxFilterCustomer";
            this.txtIdxFilterCustomer.Size = new System.Drawing.Size(150, 24);
            this.txtIdxFilterCustomer.TabIndex = 3;
            // 
            // labelIdxFrom
            // 
            this.labelIdxFrom.AutoSize = true;
            this.labelIdxFrom.Location = new System.Drawing.Point(430, 12);
            this.labelIdxFrom.Name = "labelIdxFrom";
            this.labelIdxFrom.TabIndex = 4;
            this.labelIdxFrom.Text = "From:";
            // 
            // dateIdxFilterFrom
            // 
            this.dateIdxFilterFrom.Location = new System.Drawing.Point(475, 8);
            this.dateIdxFilterFrom.Name = "dateIdxFilterFrom";
            this.dateIdxFilterFrom.Format = System.Windows.Forms.DateTimePickerFormat.Short;
            this.dateIdxFilterFrom.Size = new System.Drawing.Size(130, 24);
            this.dateIdxFilterFrom.TabIndex = 5;
            // 
            // labelIdxTo
            // 
            this.labelIdxTo.AutoSize = true;
            this.labelIdxTo.Location = new System.Drawing.Point(615, 12);
            this.labelIdxTo.Name = "labelIdxTo";
            this.labelIdxTo.TabIndex = 6;
            this.labelIdxTo.Text = "To:";
            // 
            // dateIdxFilterTo
            // 
            this.dateIdxFilterTo.Location = new System.Drawing.Point(645, 8);
            this.dateIdxFilterTo.Name = "dateIdxFilterTo";
            this.dateIdxFilterTo.Format = System.Windows.Forms.DateTimePickerFormat.Short;
            this.dateIdxFilterTo.Size = new System.Drawing.Size(130, 24);
            this.dateIdxFilterTo.TabIndex = 7;
            // 
            // btnIdxFilter
            // 
            this.btnIdxFilter.Location = new System.Drawing.Point(10, 42);
            this.btnIdxFilter.Name = "btnIdxFilter";
            this.btnIdxFilter.Size = new System.Drawing.Size(90, 30);
            this.btnIdxFilter.TabIndex = 8;
            this.btnIdxFilter.Text = "Filter";
            this.btnIdxFilter.UseVisualStyleBackColor = true;
            // 
            // btnIdxClear
            // 
            this.btnIdxClear.Location = new System.Drawing.Point(110, 42);
            this.btnIdxClear.Name = "btnIdxClear";
            this.btnIdxClear.Size = new System.Drawing.Size(90, 30);
            this.btnIdxClear.TabIndex = 9;
            this.btnIdxClear.Text = "Clear";
            this.btnIdxClear.UseVisualStyleBackColor = true;
            // 
            // labelIdxTotal
            // 
            this.labelIdxTotal.AutoSize = true;
            this.labelIdxTotal.Location = new System.Drawing.Point(430, 50);
            this.labelIdxTotal.Name = "labelIdxTotal";
            this.labelIdxTotal.TabIndex = 10;
            this.labelIdxTotal.Text = "Total tests:";
            // 
            // lblIdxTotalTests
            // 
            this.lblIdxTotalTests.AutoSize = true;
            this.lblIdxTotalTests.Location = new System.Drawing.Point(520, 50);
            this.lblIdxTotalTests.Name = "lblIdxTotalTests";
            this.lblIdxTotalTests.TabIndex = 11;
            this.lblIdxTotalTests.Text = "0";
            // 
            // lvIdxReports
            // 
            this.lvIdxReports.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
                        this.columnHeader5,
                        this.columnHeader6,
                        this.columnHeader7,
                        this.columnHeader8,
                        this.columnHeader9,
                        this.columnHeader10,
                        this.columnHeader11});
            this.lvIdxReports.FullRowSelect = true;
            this.lvIdxReports.HideSelection = false;
            this.lvIdxReports.MultiSelect = false;
            this.lvIdxReports.UseCompatibleStateImageBehavior = false;
            this.lvIdxReports.View = System.Windows.Forms.View.Details;
            this.lvIdxReports.Location = new System.Drawing.Point(10, 90);
            this.lvIdxReports.Name = "lvIdxReports";
            this.lvIdxReports.Size = new System.Drawing.Size(880, 450);
            this.lvIdxReports.TabIndex = 1;
            // 
            // panIdxBottom
            // 
            this.panIdxBottom.Controls.Add(this.btnIdxShowReport);
            this.panIdxBottom.Controls.Add(this.btnIdxExportReport);
            this.panIdxBottom.Controls.Add(this.btnIdxImportReport);
            this.panIdxBottom.Controls.Add(this.btnIdxRefresh);
            this.panIdxBottom.Controls.Add(this.btnIdxSynchronise);
            this.panIdxBottom.Controls.Add(this.btnIdxClose);
            this.panIdxBottom.Location = new System.Drawing.Point(0, 550);
            this.panIdxBottom.Name = "panIdxBottom";
            this.panIdxBottom.Size = new System.Drawing.Size(900, 50);
            this.panIdxBottom.TabIndex = 2;
            // 
            // btnIdxShowReport
            // 
            this.btnIdxShowReport.Location = new System.Drawing.Point(10, 8);
            this.btnIdxShowReport.Name = "btnIdxShowReport";
            this.btnIdxShowReport.Size = new System.Drawing.Size(120, 34);
            this.btnIdxShowReport.TabIndex = 0;
            this.btnIdxShowReport.Text = "Show Report";
            this.btnIdxShowReport.UseVisualStyleBackColor = true;
            // 
            // btnIdxExportReport
            // 
            this.btnIdxExportReport.Location = new System.Drawing.Point(140, 8);
            this.btnIdxExportReport.Name = "btnIdxExportReport";
            this.btnIdxExportReport.Size = new System.Drawing.Size(120, 34);
            this.btnIdxExportReport.TabIndex = 1;
            this.btnIdxExportReport.Text = "Export";
            this.btnIdxExportReport.UseVisualStyleBackColor = true;
            // 
            // btnIdxImportReport
            // 
            this.btnIdxImportReport.Location = new System.Drawing.Point(270, 8);
            this.btnIdxImportReport.Name = "btnIdxImportReport";
            this.btnIdxImportReport.Size = new System.Drawing.Size(120, 34);
            this.btnIdxImportReport.TabIndex = 2;
            this.btnIdxImportReport.Text = "Import";
            this.btnIdxImportReport.UseVisualStyleBackColor = true;
            // 
            // btnIdxRefresh
            // 
            this.btnIdxRefresh.Location = new System.Drawing.Point(400, 8);
            this.btnIdxRefresh.Name = "btnIdxRefresh";
            this.btnIdxRefresh.Size = new System.Drawing.Size(120, 34);
            this.btnIdxRefresh.TabIndex = 3;
            this.btnIdxRefresh.Text = "Refresh";
            this.btnIdxRefresh.UseVisualStyleBackColor = true;
            // 
            // btnIdxSynchronise
            // 
            this.btnIdxSynchronise.Location = new System.Drawing.Point(530, 8);
            this.btnIdxSynchronise.Name = "btnIdxSynchronise";
            this.btnIdxSynchronise.Size = new System.Drawing.Size(120, 34);
            this.btnIdxSynchronise.TabIndex = 4;
            this.btnIdxSynchronise.Text = "Synchronise";
            this.btnIdxSynchronise.UseVisualStyleBackColor = true;
            // 
            // btnIdxClose
            // 
            this.btnIdxClose.Location = new System.Drawing.Point(660, 8);
            this.btnIdxClose.Name = "btnIdxClose";
            this.btnIdxClose.Size = new System.Drawing.Size(120, 34);
            this.btnIdxClose.TabIndex = 5;
            this.btnIdxClose.Text = "Close";
            this.btnIdxClose.UseVisualStyleBackColor = true;
            // 
            // panOptMain
            // 
            this.panOptMain.Controls.Add(this.tabsOption);
            this.panOptMain.Location = new System.Drawing.Point(0, 0);
            this.panOptMain.Name = "panOptMain";
            this.panOptMain.Size = new System.Drawing.Size(900, 600);
            this.panOptMain.TabIndex = 0;
            // 
            // tabsOption
            // 
            this.tabsOption.Controls.Add(this.tabOptGeneral);
            this.tabsOption.Controls.Add(this.tabOptTestParam);
            this.tabsOption.Controls.Add(this.tabOptVehTypes);
            this.tabsOption.Controls.Add(this.tabOptExaminers);
            this.tabsOption.Controls.Add(this.tabOptReport);
            this.tabsOption.Controls.Add(this.tabOptVTS);
            this.tabsOption.Controls.Add(this.tabOptSmokeMeter);
            this.tabsOption.Controls.Add(this.tabOptWebCam);
            this.tabsOption.Controls.Add(this.tabOptVosaInterface);
            this.tabsOption.Controls.Add(this.tabOptMTSKeys);
            this.tabsOption.Controls.Add(this.tabOptWiFiSettings);
            this.tabsOption.Location = new System.Drawing.Point(0, 0);
            this.tabsOption.Name = "tabsOption";
            this.tabsOption.SelectedIndex = 0;
            this.tabsOption.Size = new System.Drawing.Size(900, 600);
            this.tabsOption.TabIndex = 0;
            // 
            // tabOptGeneral
            // 
            this.tabOptGeneral.Controls.Add(this.labelOptGenUnits);
            this.tabOptGeneral.Controls.Add(this.cbOptGenUnits);
            this.tabOptGeneral.Controls.Add(this.labelOptGenUnitOdometer);
            this.tabOptGeneral.Controls.Add(this.cbOptGenUnitOdometer);
            this.tabOptGeneral.Controls.Add(this.chkOptGenCoAsPPM);
            this.tabOptGeneral.Controls.Add(this.labelOptGenTemplate);
            this.tabOptGeneral.Controls.Add(this.txtOptGenTemplateFileTest);
            this.tabOptGeneral.Controls.Add(this.btnObtGenTemplateFileTestBrowse);
            this.tabOptGeneral.Controls.Add(this.cbOptGenSyncTime);
            this.tabOptGeneral.Controls.Add(this.cbOptGenLeakTest);
            this.tabOptGeneral.Controls.Add(this.btnCalibInstallO2);
            this.tabOptGeneral.Controls.Add(this.btnObtGenDefaultSettings);
            this.tabOptGeneral.Name = "tabOptGeneral";
            this.tabOptGeneral.Padding = new System.Windows.Forms.Padding(3);
            this.tabOptGeneral.Size = new System.Drawing.Size(892, 600);
            this.tabOptGeneral.TabIndex = 0;
            this.tabOptGeneral.Text = "General";
            this.tabOptGeneral.UseVisualStyleBackColor = true;
            // 
            // tabOptTestParam
            // 
            this.tabOptTestParam.Controls.Add(this.chkOptTestLimitForce);
            this.tabOptTestParam.Controls.Add(this.chkOptTestEnableDieselGasTest);
            this.tabOptTestParam.Controls.Add(this.lvOptTestLimits);
            this.tabOptTestParam.Controls.Add(this.btnOptTestLimitEdit);
            this.tabOptTestParam.Controls.Add(this.labelOptTestRespInitIdle);
            this.tabOptTestParam.Controls.Add(this.cbOptTestRespTimeInitIdle);
            this.tabOptTestParam.Controls.Add(this.labelOptTestRespFastIdle);
            this.tabOptTestParam.Controls.Add(this.cbOptTestRespTimeFastIdle);
            this.tabOptTestParam.Controls.Add(this.labelOptTestRespIdle);
            this.tabOptTestParam.Controls.Add(this.cbOptTestRespTimeIdle);
            this.tabOptTestParam.Controls.Add(this.labelOptTestPrelude);
            this.tabOptTestParam.Controls.Add(this.cbOptTestPreludeTime);
            this.tabOptTestParam.Controls.Add(this.chkOptTestSkipInitIdle);
            this.tabOptTestParam.Controls.Add(this.chkOptTestPerform2ndFastIdle);
            this.tabOptTestParam.Controls.Add(this.chkOptTestSkipOilTemp);
            this.tabOptTestParam.Name = "tabOptTestParam";
            this.tabOptTestParam.Padding = new System.Windows.Forms.Padding(3);
            this.tabOptTestParam.Size = new System.Drawing.Size(892, 600);
            this.tabOptTestParam.TabIndex = 1;
            this.tabOptTestParam.Text = "Test Parameters";
            this.tabOptTestParam.UseVisualStyleBackColor = true;
            // 
            // tabOptVehTypes
            // 
            this.tabOptVehTypes.Controls.Add(this.tvOptVehicles);
            this.tabOptVehTypes.Controls.Add(this.btnOptVehiclesAdd);
            this.tabOptVehTypes.Controls.Add(this.btnOptVehiclesEdit);
            this.tabOptVehTypes.Controls.Add(this.btnOptVehiclesDel);
            this.tabOptVehTypes.Controls.Add(this.btnOptUpdateVehicleDb);
            this.tabOptVehTypes.Name = "tabOptVehTypes";
            this.tabOptVehTypes.Padding = new System.Windows.Forms.Padding(3);
            this.tabOptVehTypes.Size = new System.Drawing.Size(892, 600);
            this.tabOptVehTypes.TabIndex = 2;
            this.tabOptVehTypes.Text = "Vehicles";
            this.tabOptVehTypes.UseVisualStyleBackColor = true;
            // 
            // tabOptExaminers
            // 
            this.tabOptExaminers.Controls.Add(this.lvOptExaminers);
            this.tabOptExaminers.Controls.Add(this.btnOptExaminerAdd);
            this.tabOptExaminers.Controls.Add(this.btnOptExaminerEdit);
            this.tabOptExaminers.Controls.Add(this.btnOptExaminerDel);
            this.tabOptExaminers.Name = "tabOptExaminers";
            this.tabOptExaminers.Padding = new System.Windows.Forms.Padding(3);
            this.tabOptExaminers.Size = new System.Drawing.Size(892, 600);
            this.tabOptExaminers.TabIndex = 3;
            this.tabOptExaminers.Text = "Examiners";
            this.tabOptExaminers.UseVisualStyleBackColor = true;
            // 
            // tabOptReport
            // 
            this.tabOptReport.Controls.Add(this.ckOptReportVIN);
            this.tabOptReport.Controls.Add(this.ckOptReportYoM);
            this.tabOptReport.Controls.Add(this.ckOptReportBody);
            this.tabOptReport.Controls.Add(this.ckOptReportEngineCC);
            this.tabOptReport.Controls.Add(this.ckOptReportLambda);
            this.tabOptReport.Controls.Add(this.ckOptReportAfr);
            this.tabOptReport.Controls.Add(this.ckOptReportOilTemp);
            this.tabOptReport.Controls.Add(this.ckOptReportShowCylinders);
            this.tabOptReport.Controls.Add(this.ckOptReportShowGraphs);
            this.tabOptReport.Controls.Add(this.ckOptReportShowGraphLimit);
            this.tabOptReport.Controls.Add(this.ckOptReportShowVts);
            this.tabOptReport.Name = "tabOptReport";
            this.tabOptReport.Padding = new System.Windows.Forms.Padding(3);
            this.tabOptReport.Size = new System.Drawing.Size(892, 600);
            this.tabOptReport.TabIndex = 4;
            this.tabOptReport.Text = "Report";
            this.tabOptReport.UseVisualStyleBackColor = true;
            // 
            // tabOptVTS
            // 
            this.tabOptVTS.Controls.Add(this.labelOptVTSName);
            this.tabOptVTS.Controls.Add(this.txtOptVTSName);
            this.tabOptVTS.Controls.Add(this.labelOptVTSAddr);
            this.tabOptVTS.Controls.Add(this.txtOptVTSAddr);
            this.tabOptVTS.Controls.Add(this.labelOptVTSNumber);
            this.tabOptVTS.Controls.Add(this.txtOptVTSNumber);
            this.tabOptVTS.Name = "tabOptVTS";
            this.tabOptVTS.Padding = new System.Windows.Forms.Padding(3);
            this.tabOptVTS.Size = new System.Drawing.Size(892, 600);
            this.tabOptVTS.TabIndex = 5;
            this.tabOptVTS.Text = "Test Station";
            this.tabOptVTS.UseVisualStyleBackColor = true;
            // 
            // tabOptSmokeMeter
            // 
            this.tabOptSmokeMeter.Controls.Add(this.labelOptSmokUnit);
            this.tabOptSmokeMeter.Controls.Add(this.cbOptSmokUnit);
            this.tabOptSmokeMeter.Controls.Add(this.ckOptSmokWeeklyCheck);
            this.tabOptSmokeMeter.Controls.Add(this.labelWCFilterOpacity);
            this.tabOptSmokeMeter.Controls.Add(this.txtWCFilterOpacity);
            this.tabOptSmokeMeter.Controls.Add(this.labelWCFilterAbsorption);
            this.tabOptSmokeMeter.Controls.Add(this.txtWCFilterAbsorption);
            this.tabOptSmokeMeter.Controls.Add(this.btnOptSmokPair);
            this.tabOptSmokeMeter.Name = "tabOptSmokeMeter";
            this.tabOptSmokeMeter.Padding = new System.Windows.Forms.Padding(3);
            this.tabOptSmokeMeter.Size = new System.Drawing.Size(892, 600);
            this.tabOptSmokeMeter.TabIndex = 6;
            this.tabOptSmokeMeter.Text = "Smoke Meter";
            this.tabOptSmokeMeter.UseVisualStyleBackColor = true;
            // 
            // tabOptWebCam
            // 
            this.tabOptWebCam.Controls.Add(this.ckOptWebCam);
            this.tabOptWebCam.Controls.Add(this.labelOptWebCam);
            this.tabOptWebCam.Controls.Add(this.cbOptWebCam);
            this.tabOptWebCam.Name = "tabOptWebCam";
            this.tabOptWebCam.Padding = new System.Windows.Forms.Padding(3);
            this.tabOptWebCam.Size = new System.Drawing.Size(892, 600);
            this.tabOptWebCam.TabIndex = 7;
            this.tabOptWebCam.Text = "Webcam";
            this.tabOptWebCam.UseVisualStyleBackColor = true;
            // 
            // tabOptVosaInterface
            // 
            this.tabOptVosaInterface.Controls.Add(this.chkOptVosaGasEnable);
            this.tabOptVosaInterface.Controls.Add(this.labelOptVosaGasPort);
            this.tabOptVosaInterface.Controls.Add(this.cbOptVosaGasPort);
            this.tabOptVosaInterface.Controls.Add(this.chkOptVosaSmokeEnable);
            this.tabOptVosaInterface.Controls.Add(this.labelOptVosaSmokePort);
            this.tabOptVosaInterface.Controls.Add(this.cbOptVosaSmokePort);
            this.tabOptVosaInterface.Name = "tabOptVosaInterface";
            this.tabOptVosaInterface.Padding = new System.Windows.Forms.Padding(3);
            this.tabOptVosaInterface.Size = new System.Drawing.Size(892, 600);
            this.tabOptVosaInterface.TabIndex = 8;
            this.tabOptVosaInterface.Text = "MOT Interface";
            this.tabOptVosaInterface.UseVisualStyleBackColor = true;
            // 
            // tabOptMTSKeys
            // 
            this.tabOptMTSKeys.Controls.Add(this.labelOptMTSKeys);
            this.tabOptMTSKeys.Controls.Add(this.btnOptMTSKeysBrowse);
            this.tabOptMTSKeys.Controls.Add(this.btnOptMTSKeysInstall);
            this.tabOptMTSKeys.Name = "tabOptMTSKeys";
            this.tabOptMTSKeys.Padding = new System.Windows.Forms.Padding(3);
            this.tabOptMTSKeys.Size = new System.Drawing.Size(892, 600);
            this.tabOptMTSKeys.TabIndex = 9;
            this.tabOptMTSKeys.Text = "MTS Keys";
            this.tabOptMTSKeys.UseVisualStyleBackColor = true;
            // 
            // tabOptWiFiSettings
            // 
            this.tabOptWiFiSettings.Controls.Add(this.labelWCTitle);
            this.tabOptWiFiSettings.Controls.Add(this.labelWCWiFiMode);
            this.tabOptWiFiSettings.Controls.Add(this.cbWCWiFiMode);
            this.tabOptWiFiSettings.Controls.Add(this.labelWCSSID);
            this.tabOptWiFiSettings.Controls.Add(this.cbWCSSID);
            this.tabOptWiFiSettings.Controls.Add(this.groupBox13);
            this.tabOptWiFiSettings.Controls.Add(this.gbIP);
            this.tabOptWiFiSettings.Controls.Add(this.gbMask);
            this.tabOptWiFiSettings.Controls.Add(this.gbGateway);
            this.tabOptWiFiSettings.Controls.Add(this.chkWCAdvancedS);
            this.tabOptWiFiSettings.Controls.Add(this.label139);
            this.tabOptWiFiSettings.Controls.Add(this.txtWCTCPIPPort);
            this.tabOptWiFiSettings.Controls.Add(this.label145);
            this.tabOptWiFiSettings.Controls.Add(this.txtWCWiFiCh);
            this.tabOptWiFiSettings.Controls.Add(this.chkWCMACAddr);
            this.tabOptWiFiSettings.Controls.Add(this.btnWCResetDefault);
            this.tabOptWiFiSettings.Controls.Add(this.btnWCSave);
            this.tabOptWiFiSettings.Controls.Add(this.btnWCCancel);
            this.tabOptWiFiSettings.Controls.Add(this.btnWCRestart);
            this.tabOptWiFiSettings.Controls.Add(this.lblstaticMsg);
            this.tabOptWiFiSettings.Controls.Add(this.gbSmokeWiFi);
            this.tabOptWiFiSettings.Controls.Add(this.gbSmokeTCP);
            this.tabOptWiFiSettings.Controls.Add(this.gbSmokeIP);
            this.tabOptWiFiSettings.Controls.Add(this.gbSmokeMask);
            this.tabOptWiFiSettings.Controls.Add(this.gbSmokeGateway);
            this.tabOptWiFiSettings.Controls.Add(this.chkSmokeAdvancedS);
            this.tabOptWiFiSettings.Controls.Add(this.label175);
            this.tabOptWiFiSettings.Controls.Add(this.txtSmokeTCPIPPort);
            this.tabOptWiFiSettings.Controls.Add(this.label174);
            this.tabOptWiFiSettings.Controls.Add(this.txtSmokeWiFiCh);
            this.tabOptWiFiSettings.Controls.Add(this.chkSmokeMACAddr);
            this.tabOptWiFiSettings.Controls.Add(this.btnSmokeWiFiDefault);
            this.tabOptWiFiSettings.Controls.Add(this.btnSmokeWiFiSave);
            this.tabOptWiFiSettings.Controls.Add(this.btnSmokeWiFiReload);
            this.tabOptWiFiSettings.Controls.Add(this.btnSmokeWiFiRestart);
            this.tabOptWiFiSettings.Name = "tabOptWiFiSettings";
            this.tabOptWiFiSettings.Padding = new System.Windows.Forms.Padding(3);
            this.tabOptWiFiSettings.Size = new System.Drawing.Size(892, 600);
            this.tabOptWiFiSettings.TabIndex = 10;
            this.tabOptWiFiSettings.Text = "Device WiFi";
            this.tabOptWiFiSettings.UseVisualStyleBackColor = true;
            // 
            // labelOptGenUnits
            // 
            this.labelOptGenUnits.AutoSize = true;
            this.labelOptGenUnits.Location = new System.Drawing.Point(10, 14);
            this.labelOptGenUnits.Name = "labelOptGenUnits";
            this.labelOptGenUnits.TabIndex = 0;
            this.labelOptGenUnits.Text = "Temperature unit:";
            // 
            // cbOptGenUnits
            // 
            this.cbOptGenUnits.FormattingEnabled = true;
            this.cbOptGenUnits.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbOptGenUnits.Location = new System.Drawing.Point(180, 10);
            this.cbOptGenUnits.Name = "cbOptGenUnits";
            this.cbOptGenUnits.Size = new System.Drawing.Size(150, 24);
            this.cbOptGenUnits.TabIndex = 1;
            // 
            // labelOptGenUnitOdometer
            // 
            this.labelOptGenUnitOdometer.AutoSize = true;
            this.labelOptGenUnitOdometer.Location = new System.Drawing.Point(10, 44);
            this.labelOptGenUnitOdometer.Name = "labelOptGenUnitOdometer";
            this.labelOptGenUnitOdometer.TabIndex = 2;
            this.labelOptGenUnitOdometer.Text = "Odometer unit:";
            // 
            // cbOptGenUnitOdometer
            // 
            this.cbOptGenUnitOdometer.FormattingEnabled = true;
            this.cbOptGenUnitOdometer.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbOptGenUnitOdometer.Location = new System.Drawing.Point(180, 40);
            this.cbOptGenUnitOdometer.Name = "cbOptGenUnitOdometer";
            this.cbOptGenUnitOdometer.Size = new System.Drawing.Size(150, 24);
            this.cbOptGenUnitOdometer.TabIndex = 3;
            // 
            // chkOptGenCoAsPPM
            // 
            this.chkOptGenCoAsPPM.Location = new System.Drawing.Point(10, 72);
            this.chkOptGenCoAsPPM.Name = "chkOptGenCoAsPPM";
            this.chkOptGenCoAsPPM.Size = new System.Drawing.Size(250, 24);
            this.chkOptGenCoAsPPM.TabIndex = 4;
            this.chkOptGenCoAsPPM.Text = "Show CO as ppm";
            this.chkOptGenCoAsPPM.UseVisualStyleBackColor = true;
            // 
            // labelOptGenTemplate
            // 
            this.labelOptGenTemplate.AutoSize = true;
            this.labelOptGenTemplate.Location = new System.Drawing.Point(10, 108);
            this.labelOptGenTemplate.Name = "labelOptGenTemplate";
            this.labelOptGenTemplate.TabIndex = 5;
            this.labelOptGenTemplate.Text = "Report template:";
            // 
            // txtOptGenTemplateFileTest
            // 
            this.txtOptGenTemplateFileTest.Location = new System.Drawing.Point(180, 104);
            this.txtOptGenTemplateFileTest.Name = "txtOptGenTemplateFileTest";
            this.txtOptGenTemplateFileTest.Size = new System.Drawing.Size(400, 24);
            this.txtOptGenTemplateFileTest.TabIndex = 6;
            // 
            // btnObtGenTemplateFileTestBrowse
            // 
            this.btnObtGenTemplateFileTestBrowse.Location = new System.Drawing.Point(590, 103);
            this.btnObtGenTemplateFileTestBrowse.Name = "btnObtGenTemplateFileTestBrowse";
            this.btnObtGenTemplateFileTestBrowse.Size = new System.Drawing.Size(40, 26);
            this.btnObtGenTemplateFileTestBrowse.TabIndex = 7;
            this.btnObtGenTemplateFileTestBrowse.Text = "...";
            this.btnObtGenTemplateFileTestBrowse.UseVisualStyleBackColor = true;
            // 
            // cbOptGenSyncTime
            // 
            this.cbOptGenSyncTime.Location = new System.Drawing.Point(10, 150);
            this.cbOptGenSyncTime.Name = "cbOptGenSyncTime";
            this.cbOptGenSyncTime.Size = new System.Drawing.Size(180, 34);
            this.cbOptGenSyncTime.TabIndex = 8;
            this.cbOptGenSyncTime.Text = "Synchronise device time";
            this.cbOptGenSyncTime.UseVisualStyleBackColor = true;
            // 
            // cbOptGenLeakTest
            // 
            this.cbOptGenLeakTest.Location = new System.Drawing.Point(200, 150);
            this.cbOptGenLeakTest.Name = "cbOptGenLeakTest";
            this.cbOptGenLeakTest.Size = new System.Drawing.Size(180, 34);
            this.cbOptGenLeakTest.TabIndex = 9;
            this.cbOptGenLeakTest.Text = "Leak test";
            this.cbOptGenLeakTest.UseVisualStyleBackColor = true;
            // 
            // btnCalibInstallO2
            // 
            this.btnCalibInstallO2.Location = new System.Drawing.Point(390, 150);
            this.btnCalibInstallO2.Name = "btnCalibInstallO2";
            this.btnCalibInstallO2.Size = new System.Drawing.Size(180, 34);
            this.btnCalibInstallO2.TabIndex = 10;
            this.btnCalibInstallO2.Text = "Install O2 sensor";
            this.btnCalibInstallO2.UseVisualStyleBackColor = true;
            // 
            // btnObtGenDefaultSettings
            // 
            this.btnObtGenDefaultSettings.Location = new System.Drawing.Point(10, 194);
            this.btnObtGenDefaultSettings.Name = "btnObtGenDefaultSettings";
            this.btnObtGenDefaultSettings.Size = new System.Drawing.Size(180, 34);
            this.btnObtGenDefaultSettings.TabIndex = 11;
            this.btnObtGenDefaultSettings.Text = "Default settings";
            this.btnObtGenDefaultSettings.UseVisualStyleBackColor = true;
            // 
            // chkOptTestLimitForce
            // 
            this.chkOptTestLimitForce.Location = new System.Drawing.Point(10, 10);
            this.chkOptTestLimitForce.Name = "chkOptTestLimitForce";
            this.chkOptTestLimitForce.Size = new System.Drawing.Size(300, 24);
            this.chkOptTestLimitForce.TabIndex = 0;
            this.chkOptTestLimitForce.Text = "Always use default limits";
            this.chkOptTestLimitForce.UseVisualStyleBackColor = true;
            // 
            // chkOptTestEnableDieselGasTest
            // 
            this.chkOptTestEnableDieselGasTest.Location = new System.Drawing.Point(10, 36);
            this.chkOptTestEnableDieselGasTest.Name = "chkOptTestEnableDieselGasTest";
            this.chkOptTestEnableDieselGasTest.Size = new System.Drawing.Size(300, 24);
            this.chkOptTestEnableDieselGasTest.TabIndex = 1;
            this.chkOptTestEnableDieselGasTest.Text = "Enable gas test for diesel";
            this.chkOptTestEnableDieselGasTest.UseVisualStyleBackColor = true;
            // 
            // lvOptTestLimits
            // 
            this.lvOptTestLimits.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
                        this.columnHeader12,
                        this.columnHeader13,
                        this.columnHeader14});
            this.lvOptTestLimits.FullRowSelect = true;
            this.lvOptTestLimits.HideSelection = false;
            this.lvOptTestLimits.MultiSelect = false;
            this.lvOptTestLimits.UseCompatibleStateImageBehavior = false;
            this.lvOptTestLimits.View = System.Windows.Forms.View.Details;
            this.lvOptTestLimits.Location = new System.Drawing.Point(10, 66);
            this.lvOptTestLimits.Name = "lvOptTestLimits";
            this.lvOptTestLimits.Size = new System.Drawing.Size(440, 260);
            this.lvOptTestLimits.TabIndex = 2;
            // 
            // btnOptTestLimitEdit
            // 
            this.btnOptTestLimitEdit.Location = new System.Drawing.Point(10, 334);
            this.btnOptTestLimitEdit.Name = "btnOptTestLimitEdit";
            this.btnOptTestLimitEdit.Size = new System.Drawing.Size(120, 30);
            this.btnOptTestLimitEdit.TabIndex = 3;
            this.btnOptTestLimitEdit.Text = "Edit limit";
            this.btnOptTestLimitEdit.UseVisualStyleBackColor = true;
            // 
            // labelOptTestRespInitIdle
            // 
            this.labelOptTestRespInitIdle.AutoSize = true;
            this.labelOptTestRespInitIdle.Location = new System.Drawing.Point(470, 70);
            this.labelOptTestRespInitIdle.Name = "labelOptTestRespInitIdle";
            this.labelOptTestRespInitIdle.TabIndex = 4;
            this.labelOptTestRespInitIdle.Text = "Initial idle response time:";
            // 
            // cbOptTestRespTimeInitIdle
            // 
            this.cbOptTestRespTimeInitIdle.FormattingEnabled = true;
            this.cbOptTestRespTimeInitIdle.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbOptTestRespTimeInitIdle.Location = new System.Drawing.Point(650, 66);
            this.cbOptTestRespTimeInitIdle.Name = "cbOptTestRespTimeInitIdle";
            this.cbOptTestRespTimeInitIdle.Size = new System.Drawing.Size(110, 24);
            this.cbOptTestRespTimeInitIdle.TabIndex = 5;
            // 
            // labelOptTestRespFastIdle
            // 
            this.labelOptTestRespFastIdle.AutoSize = true;
            this.labelOptTestRespFastIdle.Location = new System.Drawing.Point(470, 100);
            this.labelOptTestRespFastIdle.Name = "labelOptTestRespFastIdle";
            this.labelOptTestRespFastIdle.TabIndex = 6;
            this.labelOptTestRespFastIdle.Text = "Fast idle response time:";
            // 
            // cbOptTestRespTimeFastIdle
            // 
            this.cbOptTestRespTimeFastIdle.FormattingEnabled = true;
            this.cbOptTestRespTimeFastIdle.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbOptTestRespTimeFastIdle.Location = new System.Drawing.Point(650, 96);
            this.cbOptTestRespTimeFastIdle.Name = "cbOptTestRespTimeFastIdle";
            this.cbOptTestRespTimeFastIdle.Size = new System.Drawing.Size(110, 24);
            this.cbOptTestRespTimeFastIdle.TabIndex = 7;
            // 
            // labelOptTestRespIdle
            // 
            this.labelOptTestRespIdle.AutoSize = true;
            this.labelOptTestRespIdle.Location = new System.Drawing.Point(470, 130);
            this.labelOptTestRespIdle.Name = "labelOptTestRespIdle";
            this.labelOptTestRespIdle.TabIndex = 8;
            this.labelOptTestRespIdle.Text = "Idle response time:";
            // 
            // cbOptTestRespTimeIdle
            // 
            this.cbOptTestRespTimeIdle.FormattingEnabled = true;
            this.cbOptTestRespTimeIdle.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbOptTestRespTimeIdle.Location = new System.Drawing.Point(650, 126);
            this.cbOptTestRespTimeIdle.Name = "cbOptTestRespTimeIdle";
            this.cbOptTestRespTimeIdle.Size = new System.Drawing.Size(110, 24);
            this.cbOptTestRespTimeIdle.TabIndex = 9;
            // 
            // labelOptTestPrelude
            // 
            this.labelOptTestPrelude.AutoSize = true;
            this.labelOptTestPrelude.Location = new System.Drawing.Point(470, 160);
            this.labelOptTestPrelude.Name = "labelOptTestPrelude";
            this.labelOptTestPrelude.TabIndex = 10;
            this.labelOptTestPrelude.Text = "Prelude time:";
            // 
            // cbOptTestPreludeTime
            // 
            this.cbOptTestPreludeTime.FormattingEnabled = true;
            this.cbOptTestPreludeTime.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbOptTestPreludeTime.Location = new System.Drawing.Point(650, 156);
            this.cbOptTestPreludeTime.Name = "cbOptTestPreludeTime";
            this.cbOptTestPreludeTime.Size = new System.Drawing.Size(110, 24);
            this.cbOptTestPreludeTime.TabIndex = 11;
            // 
            // chkOptTestSkipInitIdle
            // 
            this.chkOptTestSkipInitIdle.Location = new System.Drawing.Point(470, 190);
            this.chkOptTestSkipInitIdle.Name = "chkOptTestSkipInitIdle";
            this.chkOptTestSkipInitIdle.Size = new System.Drawing.Size(300, 24);
            this.chkOptTestSkipInitIdle.TabIndex = 12;
            this.chkOptTestSkipInitIdle.Text = "Skip initial idle test";
            this.chkOptTestSkipInitIdle.UseVisualStyleBackColor = true;
            // 
            // chkOptTestPerform2ndFastIdle
            // 
            this.chkOptTestPerform2ndFastIdle.Location = new System.Drawing.Point(470, 216);
            this.chkOptTestPerform2ndFastIdle.Name = "chkOptTestPerform2ndFastIdle";
            this.chkOptTestPerform2ndFastIdle.Size = new System.Drawing.Size(300, 24);
            this.chkOptTestPerform2ndFastIdle.TabIndex = 13;
            this.chkOptTestPerform2ndFastIdle.Text = "Perform 2nd fast idle test";
            this.chkOptTestPerform2ndFastIdle.UseVisualStyleBackColor = true;
            // 
            // chkOptTestSkipOilTemp
            // 
            this.chkOptTestSkipOilTemp.Location = new System.Drawing.Point(470, 242);
            this.chkOptTestSkipOilTemp.Name = "chkOptTestSkipOilTemp";
            this.chkOptTestSkipOilTemp.Size = new System.Drawing.Size(300, 24);
            this.chkOptTestSkipOilTemp.TabIndex = 14;
            this.chkOptTestSkipOilTemp.Text = "Skip oil temperature check";
            this.chkOptTestSkipOilTemp.UseVisualStyleBackColor = true;
            // 
            // tvOptVehicles
            // 
            this.tvOptVehicles.Location = new System.Drawing.Point(10, 10);
            this.tvOptVehicles.Name = "tvOptVehicles";
            this.tvOptVehicles.ContextMenuStrip = this.menuVehicles;
            this.tvOptVehicles.HideSelection = false;
            this.tvOptVehicles.Size = new System.Drawing.Size(700, 400);
            this.tvOptVehicles.TabIndex = 0;
            // 
            // btnOptVehiclesAdd
            // 
            this.btnOptVehiclesAdd.Location = new System.Drawing.Point(10, 416);
            this.btnOptVehiclesAdd.Name = "btnOptVehiclesAdd";
            this.btnOptVehiclesAdd.Size = new System.Drawing.Size(100, 30);
            this.btnOptVehiclesAdd.TabIndex = 1;
            this.btnOptVehiclesAdd.Text = "Add";
            this.btnOptVehiclesAdd.UseVisualStyleBackColor = true;
            // 
            // btnOptVehiclesEdit
            // 
            this.btnOptVehiclesEdit.Location = new System.Drawing.Point(120, 416);
            this.btnOptVehiclesEdit.Name = "btnOptVehiclesEdit";
            this.btnOptVehiclesEdit.Size = new System.Drawing.Size(100, 30);
            this.btnOptVehiclesEdit.TabIndex = 2;
            this.btnOptVehiclesEdit.Text = "Edit";
            this.btnOptVehiclesEdit.UseVisualStyleBackColor = true;
            // 
            // btnOptVehiclesDel
            // 
            this.btnOptVehiclesDel.Location = new System.Drawing.Point(230, 416);
            this.btnOptVehiclesDel.Name = "btnOptVehiclesDel";
            this.btnOptVehiclesDel.Size = new System.Drawing.Size(100, 30);
            this.btnOptVehiclesDel.TabIndex = 3;
            this.btnOptVehiclesDel.Text = "Delete";
            this.btnOptVehiclesDel.UseVisualStyleBackColor = true;
            // 
            // btnOptUpdateVehicleDb
            // 
            this.btnOptUpdateVehicleDb.Location = new System.Drawing.Point(510, 416);
            this.btnOptUpdateVehicleDb.Name = "btnOptUpdateVehicleDb";
            this.btnOptUpdateVehicleDb.Size = new System.Drawing.Size(200, 30);
            this.btnOptUpdateVehicleDb.TabIndex = 4;
            this.btnOptUpdateVehicleDb.Text = "Update vehicle database";
            this.btnOptUpdateVehicleDb.UseVisualStyleBackColor = true;
            // 
            // lvOptExaminers
            // 
            this.lvOptExaminers.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
                        this.columnHeader15,
                        this.columnHeader16,
                        this.columnHeader17,
                        this.columnHeader18,
                        this.columnHeader19});
            this.lvOptExaminers.FullRowSelect = true;
            this.lvOptExaminers.HideSelection = false;
            this.lvOptExaminers.MultiSelect = false;
            this.lvOptExaminers.UseCompatibleStateImageBehavior = false;
            this.lvOptExaminers.View = System.Windows.Forms.View.Details;
            this.lvOptExaminers.Location = new System.Drawing.Point(10, 10);
            this.lvOptExaminers.Name = "lvOptExaminers";
            this.lvOptExaminers.Size = new System.Drawing.Size(700, 350);
            this.lvOptExaminers.TabIndex = 0;
            // 
            // btnOptExaminerAdd
            // 
            this.btnOptExaminerAdd.Location = new System.Drawing.Point(10, 368);
            this.btnOptExaminerAdd.Name = "btnOptExaminerAdd";
            this.btnOptExaminerAdd.Size = new System.Drawing.Size(100, 30);
            this.btnOptExaminerAdd.TabIndex = 1;
            this.btnOptExaminerAdd.Text = "Add";
            this.btnOptExaminerAdd.UseVisualStyleBackColor = true;
            // 
            // btnOptExaminerEdit
            // 
            this.btnOptExaminerEdit.Location = new System.Drawing.Point(120, 368);
            this.btnOptExaminerEdit.Name = "btnOptExaminerEdit";
            this.btnOptExaminerEdit.Size = new System.Drawing.Size(100, 30);
            this.btnOptExaminerEdit.TabIndex = 2;
            this.btnOptExaminerEdit.Text = "Edit";
            this.btnOptExaminerEdit.UseVisualStyleBackColor = true;
            // 
            // btnOptExaminerDel
            // 
            this.btnOptExaminerDel.Location = new System.Drawing.Point(230, 368);
            this.btnOptExaminerDel.Name = "btnOptExaminerDel";
            this.btnOptExaminerDel.Size = new System.Drawing.Size(100, 30);
            this.btnOptExaminerDel.TabIndex = 3;
            this.btnOptExaminerDel.Text = "Delete";
            this.btnOptExaminerDel.UseVisualStyleBackColor = true;
            // 
            // ckOptReportVIN
            // 
            this.ckOptReportVIN.Location = new System.Drawing.Point(10, 10);
            this.ckOptReportVIN.Name = "ckOptReportVIN";
            this.ckOptReportVIN.Size = new System.Drawing.Size(300, 24);
            this.ckOptReportVIN.TabIndex = 0;
            this.ckOptReportVIN.Text = "Show VIN";
            this.ckOptReportVIN.UseVisualStyleBackColor = true;
            // 
            // ckOptReportYoM
            // 
            this.ckOptReportYoM.Location = new System.Drawing.Point(10, 36);
            this.ckOptReportYoM.Name = "ckOptReportYoM";
            this.ckOptReportYoM.Size = new System.Drawing.Size(300, 24);
            this.ckOptReportYoM.TabIndex = 1;
            this.ckOptReportYoM.Text = "Show year of manufacture";
            this.ckOptReportYoM.UseVisualStyleBackColor = true;
            // 
            // ckOptReportBody
            // 
            this.ckOptReportBody.Location = new System.Drawing.Point(10, 62);
            this.ckOptReportBody.Name = "ckOptReportBody";
            this.ckOptReportBody.Size = new System.Drawing.Size(300, 24);
            this.ckOptReportBody.TabIndex = 2;
            this.ckOptReportBody.Text = "Show body";
            this.ckOptReportBody.UseVisualStyleBackColor = true;
            // 
            // ckOptReportEngineCC
            // 
            this.ckOptReportEngineCC.Location = new System.Drawing.Point(10, 88);
            this.ckOptReportEngineCC.Name = "ckOptReportEngineCC";
            this.ckOptReportEngineCC.Size = new System.Drawing.Size(300, 24);
            this.ckOptReportEngineCC.TabIndex = 3;
            this.ckOptReportEngineCC.Text = "Show engine capacity";
            this.ckOptReportEngineCC.UseVisualStyleBackColor = true;
            // 
            // ckOptReportLambda
            // 
            this.ckOptReportLambda.Location = new System.Drawing.Point(10, 114);
            this.ckOptReportLambda.Name = "ckOptReportLambda";
            this.ckOptReportLambda.Size = new System.Drawing.Size(300, 24);
            this.ckOptReportLambda.TabIndex = 4;
            this.ckOptReportLambda.Text = "Show lambda";
            this.ckOptReportLambda.UseVisualStyleBackColor = true;
            // 
            // ckOptReportAfr
            // 
            this.ckOptReportAfr.Location = new System.Drawing.Point(10, 140);
            this.ckOptReportAfr.Name = "ckOptReportAfr";
            this.ckOptReportAfr.Size = new System.Drawing.Size(300, 24);
            this.ckOptReportAfr.TabIndex = 5;
            this.ckOptReportAfr.Text = "Show AFR";
            this.ckOptReportAfr.UseVisualStyleBackColor = true;
            // 
            // ckOptReportOilTemp
            // 
            this.ckOptReportOilTemp.Location = new System.Drawing.Point(10, 166);
            this.ckOptReportOilTemp.Name = "ckOptReportOilTemp";
            this.ckOptReportOilTemp.Size = new System.Drawing.Size(300, 24);
            this.ckOptReportOilTemp.TabIndex = 6;
            this.ckOptReportOilTemp.Text = "Show oil temperature";
            this.ckOptReportOilTemp.UseVisualStyleBackColor = true;
            // 
            // ckOptReportShowCylinders
            // 
            this.ckOptReportShowCylinders.Location = new System.Drawing.Point(10, 192);
            this.ckOptReportShowCylinders.Name = "ckOptReportShowCylinders";
            this.ckOptReportShowCylinders.Size = new System.Drawing.Size(300, 24);
            this.ckOptReportShowCylinders.TabIndex = 7;
            this.ckOptReportShowCylinders.Text = "Show cylinders";
            this.ckOptReportShowCylinders.UseVisualStyleBackColor = true;
            // 
            // ckOptReportShowGraphs
            // 
            this.ckOptReportShowGraphs.Location = new System.Drawing.Point(10, 218);
            this.ckOptReportShowGraphs.Name = "ckOptReportShowGraphs";
            this.ckOptReportShowGraphs.Size = new System.Drawing.Size(300, 24);
            this.ckOptReportShowGraphs.TabIndex = 8;
            this.ckOptReportShowGraphs.Text = "Show graphs";
            this.ckOptReportShowGraphs.UseVisualStyleBackColor = true;
            // 
            // ckOptReportShowGraphLimit
            // 
            this.ckOptReportShowGraphLimit.Location = new System.Drawing.Point(10, 244);
            this.ckOptReportShowGraphLimit.Name = "ckOptReportShowGraphLimit";
            this.ckOptReportShowGraphLimit.Size = new System.Drawing.Size(300, 24);
            this.ckOptReportShowGraphLimit.TabIndex = 9;
            this.ckOptReportShowGraphLimit.Text = "Show limits on graphs";
            this.ckOptReportShowGraphLimit.UseVisualStyleBackColor = true;
            // 
            // ckOptReportShowVts
            // 
            this.ckOptReportShowVts.Location = new System.Drawing.Point(10, 270);
            this.ckOptReportShowVts.Name = "ckOptReportShowVts";
            this.ckOptReportShowVts.Size = new System.Drawing.Size(300, 24);
            this.ckOptReportShowVts.TabIndex = 10;
            this.ckOptReportShowVts.Text = "Show test station";
            this.ckOptReportShowVts.UseVisualStyleBackColor = true;
            // 
            // labelOptVTSName
            // 
            this.labelOptVTSName.AutoSize = true;
            this.labelOptVTSName.Location = new System.Drawing.Point(10, 14);
            this.labelOptVTSName.Name = "labelOptVTSName";
            this.labelOptVTSName.TabIndex = 0;
            this.labelOptVTSName.Text = "Name:";
            // 
            // txtOptVTSName
            // 
            this.txtOptVTSName.Location = new System.Drawing.Point(100, 10);
            this.txtOptVTSName.Name = "txtOptVTSName";
            this.txtOptVTSName.Size = new System.Drawing.Size(300, 24);
            this.txtOptVTSName.TabIndex = 1;
            // 
            // labelOptVTSAddr
            // 
            this.labelOptVTSAddr.AutoSize = true;
            this.labelOptVTSAddr.Location = new System.Drawing.Point(10, 44);
            this.labelOptVTSAddr.Name = "labelOptVTSAddr";
            this.labelOptVTSAddr.TabIndex = 2;
            this.labelOptVTSAddr.Text = "Address:";
            // 
            // txtOptVTSAddr
            // 
            this.txtOptVTSAddr.Location = new System.Drawing.Point(100, 40);
            this.txtOptVTSAddr.Name = "txtOptVTSAddr";
            this.txtOptVTSAddr.Size = new System.Drawing.Size(450, 24);
            this.txtOptVTSAddr.TabIndex = 3;
            // 
            // labelOptVTSNumber
            // 
            this.labelOptVTSNumber.AutoSize = true;
            this.labelOptVTSNumber.Location = new System.Drawing.Point(10, 74);
            this.labelOptVTSNumber.Name = "labelOptVTSNumber";
            this.labelOptVTSNumber.TabIndex = 4;
            this.labelOptVTSNumber.Text = "Number:";
            // 
            // txtOptVTSNumber
            // 
            this.txtOptVTSNumber.Location = new System.Drawing.Point(100, 70);
            this.txtOptVTSNumber.Name = "txtOptVTSNumber";
            this.txtOptVTSNumber.Size = new System.Drawing.Size(150, 24);
            this.txtOptVTSNumber.TabIndex = 5;
            // 
            // labelOptSmokUnit
            // 
            this.labelOptSmokUnit.AutoSize = true;
            this.labelOptSmokUnit.Location = new System.Drawing.Point(10, 14);
            this.labelOptSmokUnit.Name = "labelOptSmokUnit";
            this.labelOptSmokUnit.TabIndex = 0;
            this.labelOptSmokUnit.Text = "Smoke unit:";
            // 
            // cbOptSmokUnit
            // 
            this.cbOptSmokUnit.FormattingEnabled = true;
            this.cbOptSmokUnit.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbOptSmokUnit.Location = new System.Drawing.Point(250, 10);
            this.cbOptSmokUnit.Name = "cbOptSmokUnit";
            this.cbOptSmokUnit.Size = new System.Drawing.Size(160, 24);
            this.cbOptSmokUnit.TabIndex = 1;
            // 
            // ckOptSmokWeeklyCheck
            // 
            this.ckOptSmokWeeklyCheck.Location = new System.Drawing.Point(10, 40);
            this.ckOptSmokWeeklyCheck.Name = "ckOptSmokWeeklyCheck";
            this.ckOptSmokWeeklyCheck.Size = new System.Drawing.Size(300, 24);
            this.ckOptSmokWeeklyCheck.TabIndex = 2;
            this.ckOptSmokWeeklyCheck.Text = "Weekly reference filter check";
            this.ckOptSmokWeeklyCheck.UseVisualStyleBackColor = true;
            // 
            // labelWCFilterOpacity
            // 
            this.labelWCFilterOpacity.AutoSize = true;
            this.labelWCFilterOpacity.Location = new System.Drawing.Point(10, 74);
            this.labelWCFilterOpacity.Name = "labelWCFilterOpacity";
            this.labelWCFilterOpacity.TabIndex = 3;
            this.labelWCFilterOpacity.Text = "Reference filter opacity (%):";
            // 
            // txtWCFilterOpacity
            // 
            this.txtWCFilterOpacity.Location = new System.Drawing.Point(250, 70);
            this.txtWCFilterOpacity.Name = "txtWCFilterOpacity";
            this.txtWCFilterOpacity.Size = new System.Drawing.Size(100, 24);
            this.txtWCFilterOpacity.TabIndex = 4;
            // 
            // labelWCFilterAbsorption
            // 
            this.labelWCFilterAbsorption.AutoSize = true;
            this.labelWCFilterAbsorption.Location = new System.Drawing.Point(10, 104);
            this.labelWCFilterAbsorption.Name = "labelWCFilterAbsorption";
            this.labelWCFilterAbsorption.TabIndex = 5;
            this.labelWCFilterAbsorption.Text = "Reference filter absorption (m-1):";
            // 
            // txtWCFilterAbsorption
            // 
            this.txtWCFilterAbsorption.Location = new System.Drawing.Point(250, 100);
            this.txtWCFilterAbsorption.Name = "txtWCFilterAbsorption";
            this.txtWCFilterAbsorption.ReadOnly = true;
            this.txtWCFilterAbsorption.Size = new System.Drawing.Size(100, 24);
            this.txtWCFilterAbsorption.TabIndex = 6;
            // 
            // btnOptSmokPair
            // 
            this.btnOptSmokPair.Location = new System.Drawing.Point(10, 140);
            this.btnOptSmokPair.Name = "btnOptSmokPair";
            this.btnOptSmokPair.Size = new System.Drawing.Size(160, 30);
            this.btnOptSmokPair.TabIndex = 7;
            this.btnOptSmokPair.Text = "Pair smoke meter";
            this.btnOptSmokPair.UseVisualStyleBackColor = true;
            // 
            // ckOptWebCam
            // 
            this.ckOptWebCam.Location = new System.Drawing.Point(10, 10);
            this.ckOptWebCam.Name = "ckOptWebCam";
            this.ckOptWebCam.Size = new System.Drawing.Size(300, 24);
            this.ckOptWebCam.TabIndex = 0;
            this.ckOptWebCam.Text = "Take a vehicle photo with the webcam";
            this.ckOptWebCam.UseVisualStyleBackColor = true;
            // 
            // labelOptWebCam
            // 
            this.labelOptWebCam.AutoSize = true;
            this.labelOptWebCam.Location = new System.Drawing.Point(10, 44);
            this.labelOptWebCam.Name = "labelOptWebCam";
            this.labelOptWebCam.TabIndex = 1;
            this.labelOptWebCam.Text = "Webcam:";
            // 
            // cbOptWebCam
            // 
            this.cbOptWebCam.FormattingEnabled = true;
            this.cbOptWebCam.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbOptWebCam.Location = new System.Drawing.Point(100, 40);
            this.cbOptWebCam.Name = "cbOptWebCam";
            this.cbOptWebCam.Size = new System.Drawing.Size(300, 24);
            this.cbOptWebCam.TabIndex = 2;
            // 
            // chkOptVosaGasEnable
            // 
            this.chkOptVosaGasEnable.Location = new System.Drawing.Point(10, 10);
            this.chkOptVosaGasEnable.Name = "chkOptVosaGasEnable";
            this.chkOptVosaGasEnable.Size = new System.Drawing.Size(300, 24);
            this.chkOptVosaGasEnable.TabIndex = 0;
            this.chkOptVosaGasEnable.Text = "Enable gas analyser MOT interface";
            this.chkOptVosaGasEnable.UseVisualStyleBackColor = true;
            // 
            // labelOptVosaGasPort
            // 
            this.labelOptVosaGasPort.AutoSize = true;
            this.labelOptVosaGasPort.Location = new System.Drawing.Point(30, 44);
            this.labelOptVosaGasPort.Name = "labelOptVosaGasPort";
            this.labelOptVosaGasPort.TabIndex = 1;
            this.labelOptVosaGasPort.Text = "Com Port:";
            // 
            // cbOptVosaGasPort
            // 
            this.cbOptVosaGasPort.FormattingEnabled = true;
            this.cbOptVosaGasPort.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbOptVosaGasPort.Location = new System.Drawing.Point(120, 40);
            this.cbOptVosaGasPort.Name = "cbOptVosaGasPort";
            this.cbOptVosaGasPort.Size = new System.Drawing.Size(120, 24);
            this.cbOptVosaGasPort.TabIndex = 2;
            // 
            // chkOptVosaSmokeEnable
            // 
            this.chkOptVosaSmokeEnable.Location = new System.Drawing.Point(10, 80);
            this.chkOptVosaSmokeEnable.Name = "chkOptVosaSmokeEnable";
            this.chkOptVosaSmokeEnable.Size = new System.Drawing.Size(300, 24);
            this.chkOptVosaSmokeEnable.TabIndex = 3;
            this.chkOptVosaSmokeEnable.Text = "Enable smoke meter MOT interface";
            this.chkOptVosaSmokeEnable.UseVisualStyleBackColor = true;
            // 
            // labelOptVosaSmokePort
            // 
            this.labelOptVosaSmokePort.AutoSize = true;
            this.labelOptVosaSmokePort.Location = new System.Drawing.Point(30, 114);
            this.labelOptVosaSmokePort.Name = "labelOptVosaSmokePort";
            this.labelOptVosaSmokePort.TabIndex = 4;
            this.labelOptVosaSmokePort.Text = "Com Port:";
            // 
            // cbOptVosaSmokePort
            // 
            this.cbOptVosaSmokePort.FormattingEnabled = true;
            this.cbOptVosaSmokePort.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbOptVosaSmokePort.Location = new System.Drawing.Point(120, 110);
            this.cbOptVosaSmokePort.Name = "cbOptVosaSmokePort";
            this.cbOptVosaSmokePort.Size = new System.Drawing.Size(120, 24);
            this.cbOptVosaSmokePort.TabIndex = 5;
            // 
            // labelOptMTSKeys
            // 
            this.labelOptMTSKeys.AutoSize = true;
            this.labelOptMTSKeys.Location = new System.Drawing.Point(10, 14);
            this.labelOptMTSKeys.Name = "labelOptMTSKeys";
            this.labelOptMTSKeys.TabIndex = 0;
            this.labelOptMTSKeys.Text = "MTS certificates:";
            // 
            // btnOptMTSKeysBrowse
            // 
            this.btnOptMTSKeysBrowse.Location = new System.Drawing.Point(10, 40);
            this.btnOptMTSKeysBrowse.Name = "btnOptMTSKeysBrowse";
            this.btnOptMTSKeysBrowse.Size = new System.Drawing.Size(180, 30);
            this.btnOptMTSKeysBrowse.TabIndex = 1;
            this.btnOptMTSKeysBrowse.Text = "Browse certificates...";
            this.btnOptMTSKeysBrowse.UseVisualStyleBackColor = true;
            // 
            // btnOptMTSKeysInstall
            // 
            this.btnOptMTSKeysInstall.Location = new System.Drawing.Point(200, 40);
            this.btnOptMTSKeysInstall.Name = "btnOptMTSKeysInstall";
            this.btnOptMTSKeysInstall.Size = new System.Drawing.Size(180, 30);
            this.btnOptMTSKeysInstall.TabIndex = 2;
            this.btnOptMTSKeysInstall.Text = "Install certificates";
            this.btnOptMTSKeysInstall.UseVisualStyleBackColor = true;
            // 
            // labelWCTitle
            // 
            this.labelWCTitle.AutoSize = true;
            this.labelWCTitle.Location = new System.Drawing.Point(10, 8);
            this.labelWCTitle.Name = "labelWCTitle";
            this.labelWCTitle.TabIndex = 0;
            this.labelWCTitle.Text = "Gas Analyser";
            // 
            // labelWCWiFiMode
            // 
            this.labelWCWiFiMode.AutoSize = true;
            this.labelWCWiFiMode.Location = new System.Drawing.Point(10, 34);
            this.labelWCWiFiMode.Name = "labelWCWiFiMode";
            this.labelWCWiFiMode.TabIndex = 1;
            this.labelWCWiFiMode.Text = "WiFi mode:";
            // 
            // cbWCWiFiMode
            // 
            this.cbWCWiFiMode.FormattingEnabled = true;
            this.cbWCWiFiMode.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbWCWiFiMode.Location = new System.Drawing.Point(120, 30);
            this.cbWCWiFiMode.Name = "cbWCWiFiMode";
            this.cbWCWiFiMode.Size = new System.Drawing.Size(200, 24);
            this.cbWCWiFiMode.TabIndex = 2;
            // 
            // labelWCSSID
            // 
            this.labelWCSSID.AutoSize = true;
            this.labelWCSSID.Location = new System.Drawing.Point(10, 64);
            this.labelWCSSID.Name = "labelWCSSID";
            this.labelWCSSID.TabIndex = 3;
            this.labelWCSSID.Text = "SSID:";
            // 
            // cbWCSSID
            // 
            this.cbWCSSID.FormattingEnabled = true;
            this.cbWCSSID.Location = new System.Drawing.Point(120, 60);
            this.cbWCSSID.Name = "cbWCSSID";
            this.cbWCSSID.Size = new System.Drawing.Size(200, 24);
            this.cbWCSSID.TabIndex = 4;
            // 
            // groupBox13
            // 
            this.groupBox13.Controls.Add(this.label137);
            this.groupBox13.Controls.Add(this.cbWCSecureType);
            this.groupBox13.Controls.Add(this.label138);
            this.groupBox13.Controls.Add(this.txtWCPassword);
            this.groupBox13.Location = new System.Drawing.Point(10, 88);
            this.groupBox13.Name = "groupBox13";
            this.groupBox13.Size = new System.Drawing.Size(420, 80);
            this.groupBox13.TabIndex = 5;
            this.groupBox13.Text = "Security";
            // 
            // label137
            // 
            this.label137.AutoSize = true;
            this.label137.Location = new System.Drawing.Point(10, 22);
            this.label137.Name = "label137";
            this.label137.TabIndex = 0;
            this.label137.Text = "Security type:";
            // 
            // cbWCSecureType
            // 
            this.cbWCSecureType.FormattingEnabled = true;
            this.cbWCSecureType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbWCSecureType.Items.AddRange(new object[] {
                        "None",
                        "WEP Shared",
                        "WPA2-PSK",
                        "WPA2 Mixed"});
            this.cbWCSecureType.Location = new System.Drawing.Point(120, 18);
            this.cbWCSecureType.Name = "cbWCSecureType";
            this.cbWCSecureType.Size = new System.Drawing.Size(200, 24);
            this.cbWCSecureType.TabIndex = 1;
            // 
            // label138
            // 
            this.label138.AutoSize = true;
            this.label138.Location = new System.Drawing.Point(10, 52);
            this.label138.Name = "label138";
            this.label138.TabIndex = 2;
            this.label138.Text = "Password:";
            // 
            // txtWCPassword
            // 
            this.txtWCPassword.Location = new System.Drawing.Point(120, 48);
            this.txtWCPassword.Name = "txtWCPassword";
            this.txtWCPassword.Size = new System.Drawing.Size(200, 24);
            this.txtWCPassword.TabIndex = 3;
            // 
            // gbIP
            // 
            this.gbIP.Controls.Add(this.IP1);
            this.gbIP.Controls.Add(this.IP2);
            this.gbIP.Controls.Add(this.IP3);
            this.gbIP.Controls.Add(this.IP4);
            this.gbIP.Location = new System.Drawing.Point(10, 172);
            this.gbIP.Name = "gbIP";
            this.gbIP.Size = new System.Drawing.Size(210, 46);
            this.gbIP.TabIndex = 6;
            this.gbIP.Text = "IP Address";
            // 
            // IP1
            // 
            this.IP1.Location = new System.Drawing.Point(8, 17);
            this.IP1.Name = "IP1";
            this.IP1.MaxLength = 3;
            this.IP1.Size = new System.Drawing.Size(42, 20);
            this.IP1.TabIndex = 0;
            // 
            // IP2
            // 
            this.IP2.Location = new System.Drawing.Point(58, 17);
            this.IP2.Name = "IP2";
            this.IP2.MaxLength = 3;
            this.IP2.Size = new System.Drawing.Size(42, 20);
            this.IP2.TabIndex = 1;
            // 
            // IP3
            // 
            this.IP3.Location = new System.Drawing.Point(108, 17);
            this.IP3.Name = "IP3";
            this.IP3.MaxLength = 3;
            this.IP3.Size = new System.Drawing.Size(42, 20);
            this.IP3.TabIndex = 2;
            // 
            // IP4
            // 
            this.IP4.Location = new System.Drawing.Point(158, 17);
            this.IP4.Name = "IP4";
            this.IP4.MaxLength = 3;
            this.IP4.Size = new System.Drawing.Size(42, 20);
            this.IP4.TabIndex = 3;
            // 
            // gbMask
            // 
            this.gbMask.Controls.Add(this.Mask1);
            this.gbMask.Controls.Add(this.Mask2);
            this.gbMask.Controls.Add(this.Mask3);
            this.gbMask.Controls.Add(this.Mask4);
            this.gbMask.Location = new System.Drawing.Point(10, 220);
            this.gbMask.Name = "gbMask";
            this.gbMask.Size = new System.Drawing.Size(210, 46);
            this.gbMask.TabIndex = 7;
            this.gbMask.Text = "Subnet Mask";
            // 
            // Mask1
            // 
            this.Mask1.Location = new System.Drawing.Point(8, 17);
            this.Mask1.Name = "Mask1";
            this.Mask1.MaxLength = 3;
            this.Mask1.Size = new System.Drawing.Size(42, 20);
            this.Mask1.TabIndex = 0;
            // 
            // Mask2
            // 
            this.Mask2.Location = new System.Drawing.Point(58, 17);
            this.Mask2.Name = "Mask2";
            this.Mask2.MaxLength = 3;
            this.Mask2.Size = new System.Drawing.Size(42, 20);
            this.Mask2.TabIndex = 1;
            // 
            // Mask3
            // 
            this.Mask3.Location = new System.Drawing.Point(108, 17);
            this.Mask3.Name = "Mask3";
            this.Mask3.MaxLength = 3;
            this.Mask3.Size = new System.Drawing.Size(42, 20);
            this.Mask3.TabIndex = 2;
            // 
            // Mask4
            // 
            this.Mask4.Location = new System.Drawing.Point(158, 17);
            this.Mask4.Name = "Mask4";
            this.Mask4.MaxLength = 3;
            this.Mask4.Size = new System.Drawing.Size(42, 20);
            this.Mask4.TabIndex = 3;
            // 
            // gbGateway
            // 
            this.gbGateway.Controls.Add(this.GW1);
            this.gbGateway.Controls.Add(this.GW2);
            this.gbGateway.Controls.Add(this.GW3);
            this.gbGateway.Controls.Add(this.GW4);
            this.gbGateway.Location = new System.Drawing.Point(10, 268);
            this.gbGateway.Name = "gbGateway";
            this.gbGateway.Size = new System.Drawing.Size(210, 46);
            this.gbGateway.TabIndex = 8;
            this.gbGateway.Text = "Gateway";
            // 
            // GW1
            // 
            this.GW1.Location = new System.Drawing.Point(8, 17);
            this.GW1.Name = "GW1";
            this.GW1.MaxLength = 3;
            this.GW1.Size = new System.Drawing.Size(42, 20);
            this.GW1.TabIndex = 0;
            // 
            // GW2
            // 
            this.GW2.Location = new System.Drawing.Point(58, 17);
            this.GW2.Name = "GW2";
            this.GW2.MaxLength = 3;
            this.GW2.Size = new System.Drawing.Size(42, 20);
            this.GW2.TabIndex = 1;
            // 
            // GW3
            // 
            this.GW3.Location = new System.Drawing.Point(108, 17);
            this.GW3.Name = "GW3";
            this.GW3.MaxLength = 3;
            this.GW3.Size = new System.Drawing.Size(42, 20);
            this.GW3.TabIndex = 2;
            // 
            // GW4
            // 
            this.GW4.Location = new System.Drawing.Point(158, 17);
            this.GW4.Name = "GW4";
            this.GW4.MaxLength = 3;
            this.GW4.Size = new System.Drawing.Size(42, 20);
            this.GW4.TabIndex = 3;
            // 
            // chkWCAdvancedS
            // 
            this.chkWCAdvancedS.Location = new System.Drawing.Point(230, 180);
            this.chkWCAdvancedS.Name = "chkWCAdvancedS";
            this.chkWCAdvancedS.Size = new System.Drawing.Size(200, 24);
            this.chkWCAdvancedS.TabIndex = 9;
            this.chkWCAdvancedS.Text = "Advanced settings";
            this.chkWCAdvancedS.UseVisualStyleBackColor = true;
            // 
            // label139
            // 
            this.label139.AutoSize = true;
            this.label139.Location = new System.Drawing.Point(230, 214);
            this.label139.Name = "label139";
            this.label139.TabIndex = 10;
            this.label139.Text = "TCP port:";
            // 
            // txtWCTCPIPPort
            // 
            this.txtWCTCPIPPort.Location = new System.Drawing.Point(330, 210);
            this.txtWCTCPIPPort.Name = "txtWCTCPIPPort";
            this.txtWCTCPIPPort.Size = new System.Drawing.Size(90, 24);
            this.txtWCTCPIPPort.TabIndex = 11;
            // 
            // label145
            // 
            this.label145.AutoSize = true;
            this.label145.Location = new System.Drawing.Point(230, 244);
            this.label145.Name = "label145";
            this.label145.TabIndex = 12;
            this.label145.Text = "WiFi channel:";
            // 
            // txtWCWiFiCh
            // 
            this.txtWCWiFiCh.Location = new System.Drawing.Point(330, 240);
            this.txtWCWiFiCh.Name = "txtWCWiFiCh";
            this.txtWCWiFiCh.Size = new System.Drawing.Size(90, 24);
            this.txtWCWiFiCh.TabIndex = 13;
            // 
            // chkWCMACAddr
            // 
            this.chkWCMACAddr.Location = new System.Drawing.Point(230, 270);
            this.chkWCMACAddr.Name = "chkWCMACAddr";
            this.chkWCMACAddr.Size = new System.Drawing.Size(200, 24);
            this.chkWCMACAddr.TabIndex = 14;
            this.chkWCMACAddr.Text = "Assign new MAC address";
            this.chkWCMACAddr.UseVisualStyleBackColor = true;
            // 
            // btnWCResetDefault
            // 
            this.btnWCResetDefault.Location = new System.Drawing.Point(10, 320);
            this.btnWCResetDefault.Name = "btnWCResetDefault";
            this.btnWCResetDefault.Size = new System.Drawing.Size(100, 30);
            this.btnWCResetDefault.TabIndex = 15;
            this.btnWCResetDefault.Text = "Default";
            this.btnWCResetDefault.UseVisualStyleBackColor = true;
            // 
            // btnWCSave
            // 
            this.btnWCSave.Location = new System.Drawing.Point(115, 320);
            this.btnWCSave.Name = "btnWCSave";
            this.btnWCSave.Size = new System.Drawing.Size(100, 30);
            this.btnWCSave.TabIndex = 16;
            this.btnWCSave.Text = "Save";
            this.btnWCSave.UseVisualStyleBackColor = true;
            // 
            // btnWCCancel
            // 
            this.btnWCCancel.Location = new System.Drawing.Point(220, 320);
            this.btnWCCancel.Name = "btnWCCancel";
            this.btnWCCancel.Size = new System.Drawing.Size(100, 30);
            this.btnWCCancel.TabIndex = 17;
            this.btnWCCancel.Text = "Reload";
            this.btnWCCancel.UseVisualStyleBackColor = true;
            // 
            // btnWCRestart
            // 
            this.btnWCRestart.Location = new System.Drawing.Point(325, 320);
            this.btnWCRestart.Name = "btnWCRestart";
            this.btnWCRestart.Size = new System.Drawing.Size(100, 30);
            this.btnWCRestart.TabIndex = 18;
            this.btnWCRestart.Text = "Restart";
            this.btnWCRestart.UseVisualStyleBackColor = true;
            // 
            // lblstaticMsg
            // 
            this.lblstaticMsg.Location = new System.Drawing.Point(10, 358);
            this.lblstaticMsg.Name = "lblstaticMsg";
            this.lblstaticMsg.Size = new System.Drawing.Size(440, 40);
            this.lblstaticMsg.TabIndex = 19;
            this.lblstaticMsg.Text = "WiFi settings cannot be changed while connected over WiFi. Connect by RS232 to change them.";
            // 
            // gbSmokeWiFi
            // 
            this.gbSmokeWiFi.Controls.Add(this.labelSmokeWiFiMode);
            this.gbSmokeWiFi.Controls.Add(this.cbSmokeWiFiMode);
            this.gbSmokeWiFi.Controls.Add(this.labelSmokeSSID);
            this.gbSmokeWiFi.Controls.Add(this.cbSmokeSSID);
            this.gbSmokeWiFi.Location = new System.Drawing.Point(450, 4);
            this.gbSmokeWiFi.Name = "gbSmokeWiFi";
            this.gbSmokeWiFi.Size = new System.Drawing.Size(430, 84);
            this.gbSmokeWiFi.TabIndex = 20;
            this.gbSmokeWiFi.Text = "Smoke Meter";
            // 
            // labelSmokeWiFiMode
            // 
            this.labelSmokeWiFiMode.AutoSize = true;
            this.labelSmokeWiFiMode.Location = new System.Drawing.Point(10, 24);
            this.labelSmokeWiFiMode.Name = "labelSmokeWiFiMode";
            this.labelSmokeWiFiMode.TabIndex = 0;
            this.labelSmokeWiFiMode.Text = "WiFi mode:";
            // 
            // cbSmokeWiFiMode
            // 
            this.cbSmokeWiFiMode.FormattingEnabled = true;
            this.cbSmokeWiFiMode.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbSmokeWiFiMode.Location = new System.Drawing.Point(110, 20);
            this.cbSmokeWiFiMode.Name = "cbSmokeWiFiMode";
            this.cbSmokeWiFiMode.Size = new System.Drawing.Size(200, 24);
            this.cbSmokeWiFiMode.TabIndex = 1;
            // 
            // labelSmokeSSID
            // 
            this.labelSmokeSSID.AutoSize = true;
            this.labelSmokeSSID.Location = new System.Drawing.Point(10, 54);
            this.labelSmokeSSID.Name = "labelSmokeSSID";
            this.labelSmokeSSID.TabIndex = 2;
            this.labelSmokeSSID.Text = "SSID:";
            // 
            // cbSmokeSSID
            // 
            this.cbSmokeSSID.FormattingEnabled = true;
            this.cbSmokeSSID.Location = new System.Drawing.Point(110, 50);
            this.cbSmokeSSID.Name = "cbSmokeSSID";
            this.cbSmokeSSID.Size = new System.Drawing.Size(200, 24);
            this.cbSmokeSSID.TabIndex = 3;
            // 
            // gbSmokeTCP
            // 
            this.gbSmokeTCP.Controls.Add(this.label170);
            this.gbSmokeTCP.Controls.Add(this.cbSmokeSecureType);
            this.gbSmokeTCP.Controls.Add(this.label169);
            this.gbSmokeTCP.Controls.Add(this.txtSmokePassword);
            this.gbSmokeTCP.Location = new System.Drawing.Point(450, 88);
            this.gbSmokeTCP.Name = "gbSmokeTCP";
            this.gbSmokeTCP.Size = new System.Drawing.Size(430, 80);
            this.gbSmokeTCP.TabIndex = 21;
            this.gbSmokeTCP.Text = "Security";
            // 
            // label170
            // 
            this.label170.AutoSize = true;
            this.label170.Location = new System.Drawing.Point(10, 22);
            this.label170.Name = "label170";
            this.label170.TabIndex = 0;
            this.label170.Text = "Security type:";
            // 
            // cbSmokeSecureType
            // 
            this.cbSmokeSecureType.FormattingEnabled = true;
            this.cbSmokeSecureType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbSmokeSecureType.Items.AddRange(new object[] {
                        "None",
                        "WEP Shared",
                        "WPA2-PSK",
                        "WPA2 Mixed"});
            this.cbSmokeSecureType.Location = new System.Drawing.Point(110, 18);
            this.cbSmokeSecureType.Name = "cbSmokeSecureType";
            this.cbSmokeSecureType.Size = new System.Drawing.Size(200, 24);
            this.cbSmokeSecureType.TabIndex = 1;
            // 
            // label169
            // 
            this.label169.AutoSize = true;
            this.label169.Location = new System.Drawing.Point(10, 52);
            this.label169.Name = "label169";
            this.label169.TabIndex = 2;
            this.label169.Text = "Password:";
            // 
            // txtSmokePassword
            // 
            this.txtSmokePassword.Location = new System.Drawing.Point(110, 48);
            this.txtSmokePassword.Name = "txtSmokePassword";
            this.txtSmokePassword.Size = new System.Drawing.Size(200, 24);
            this.txtSmokePassword.TabIndex = 3;
            // 
            // gbSmokeIP
            // 
            this.gbSmokeIP.Controls.Add(this.SmokeIP1);
            this.gbSmokeIP.Controls.Add(this.SmokeIP2);
            this.gbSmokeIP.Controls.Add(this.SmokeIP3);
            this.gbSmokeIP.Controls.Add(this.SmokeIP4);
            this.gbSmokeIP.Location = new System.Drawing.Point(450, 172);
            this.gbSmokeIP.Name = "gbSmokeIP";
            this.gbSmokeIP.Size = new System.Drawing.Size(210, 46);
            this.gbSmokeIP.TabIndex = 22;
            this.gbSmokeIP.Text = "IP Address";
            // 
            // SmokeIP1
            // 
            this.SmokeIP1.Location = new System.Drawing.Point(8, 17);
            this.SmokeIP1.Name = "SmokeIP1";
            this.SmokeIP1.MaxLength = 3;
            this.SmokeIP1.Size = new System.Drawing.Size(42, 20);
            this.SmokeIP1.TabIndex = 0;
            // 
            // SmokeIP2
            // 
            this.SmokeIP2.Location = new System.Drawing.Point(58, 17);
            this.SmokeIP2.Name = "SmokeIP2";
            this.SmokeIP2.MaxLength = 3;
            this.SmokeIP2.Size = new System.Drawing.Size(42, 20);
            this.SmokeIP2.TabIndex = 1;
            // 
            // SmokeIP3
            // 
            this.SmokeIP3.Location = new System.Drawing.Point(108, 17);
            this.SmokeIP3.Name = "SmokeIP3";
            this.SmokeIP3.MaxLength = 3;
            this.SmokeIP3.Size = new System.Drawing.Size(42, 20);
            this.SmokeIP3.TabIndex = 2;
            // 
            // SmokeIP4
            // 
            this.SmokeIP4.Location = new System.Drawing.Point(158, 17);
            this.SmokeIP4.Name = "SmokeIP4";
            this.SmokeIP4.MaxLength = 3;
            this.SmokeIP4.Size = new System.Drawing.Size(42, 20);
            this.SmokeIP4.TabIndex = 3;
            // 
            // gbSmokeMask
            // 
            this.gbSmokeMask.Controls.Add(this.SmokeMask1);
            this.gbSmokeMask.Controls.Add(this.SmokeMask2);
            this.gbSmokeMask.Controls.Add(this.SmokeMask3);
            this.gbSmokeMask.Controls.Add(this.SmokeMask4);
            this.gbSmokeMask.Location = new System.Drawing.Point(450, 220);
            this.gbSmokeMask.Name = "gbSmokeMask";
            this.gbSmokeMask.Size = new System.Drawing.Size(210, 46);
            this.gbSmokeMask.TabIndex = 23;
            this.gbSmokeMask.Text = "Subnet Mask";
            // 
            // SmokeMask1
            // 
            this.SmokeMask1.Location = new System.Drawing.Point(8, 17);
            this.SmokeMask1.Name = "SmokeMask1";
            this.SmokeMask1.MaxLength = 3;
            this.SmokeMask1.Size = new System.Drawing.Size(42, 20);
            this.SmokeMask1.TabIndex = 0;
            // 
            // SmokeMask2
            // 
            this.SmokeMask2.Location = new System.Drawing.Point(58, 17);
            this.SmokeMask2.Name = "SmokeMask2";
            this.SmokeMask2.MaxLength = 3;
            this.SmokeMask2.Size = new System.Drawing.Size(42, 20);
            this.SmokeMask2.TabIndex = 1;
            // 
            // SmokeMask3
            // 
            this.SmokeMask3.Location = new System.Drawing.Point(108, 17);
            this.SmokeMask3.Name = "SmokeMask3";
            this.SmokeMask3.MaxLength = 3;
            this.SmokeMask3.Size = new System.Drawing.Size(42, 20);
            this.SmokeMask3.TabIndex = 2;
            // 
            // SmokeMask4
            // 
            this.SmokeMask4.Location = new System.Drawing.Point(158, 17);
            this.SmokeMask4.Name = "SmokeMask4";
            this.SmokeMask4.MaxLength = 3;
            this.SmokeMask4.Size = new System.Drawing.Size(42, 20);
            this.SmokeMask4.TabIndex = 3;
            // 
            // gbSmokeGateway
            // 
            this.gbSmokeGateway.Controls.Add(this.SmokeGW1);
            this.gbSmokeGateway.Controls.Add(this.SmokeGW2);
            this.gbSmokeGateway.Controls.Add(this.SmokeGW3);
            this.gbSmokeGateway.Controls.Add(this.SmokeGW4);
            this.gbSmokeGateway.Location = new System.Drawing.Point(450, 268);
            this.gbSmokeGateway.Name = "gbSmokeGateway";
            this.gbSmokeGateway.Size = new System.Drawing.Size(210, 46);
            this.gbSmokeGateway.TabIndex = 24;
            this.gbSmokeGateway.Text = "Gateway";
            // 
            // SmokeGW1
            // 
            this.SmokeGW1.Location = new System.Drawing.Point(8, 17);
            this.SmokeGW1.Name = "SmokeGW1";
            this.SmokeGW1.MaxLength = 3;
            this.SmokeGW1.Size = new System.Drawing.Size(42, 20);
            this.SmokeGW1.TabIndex = 0;
            // 
            // SmokeGW2
            // 
            this.SmokeGW2.Location = new System.Drawing.Point(58, 17);
            this.SmokeGW2.Name = "SmokeGW2";
            this.SmokeGW2.MaxLength = 3;
            this.SmokeGW2.Size = new System.Drawing.Size(42, 20);
            this.SmokeGW2.TabIndex = 1;
            // 
            // SmokeGW3
            // 
            this.SmokeGW3.Location = new System.Drawing.Point(108, 17);
            this.SmokeGW3.Name = "SmokeGW3";
            this.SmokeGW3.MaxLength = 3;
            this.SmokeGW3.Size = new System.Drawing.Size(42, 20);
            this.SmokeGW3.TabIndex = 2;
            // 
            // SmokeGW4
            // 
            this.SmokeGW4.Location = new System.Drawing.Point(158, 17);
            this.SmokeGW4.Name = "SmokeGW4";
            this.SmokeGW4.MaxLength = 3;
            this.SmokeGW4.Size = new System.Drawing.Size(42, 20);
            this.SmokeGW4.TabIndex = 3;
            // 
            // chkSmokeAdvancedS
            // 
            this.chkSmokeAdvancedS.Location = new System.Drawing.Point(670, 180);
            this.chkSmokeAdvancedS.Name = "chkSmokeAdvancedS";
            this.chkSmokeAdvancedS.Size = new System.Drawing.Size(200, 24);
            this.chkSmokeAdvancedS.TabIndex = 25;
            this.chkSmokeAdvancedS.Text = "Advanced settings";
            this.chkSmokeAdvancedS.UseVisualStyleBackColor = true;
            // 
            // label175
            // 
            this.label175.AutoSize = true;
            this.label175.Location = new System.Drawing.Point(670, 214);
            this.label175.Name = "label175";
            this.label175.TabIndex = 26;
            this.label175.Text = "TCP port:";
            // 
            // txtSmokeTCPIPPort
            // 
            this.txtSmokeTCPIPPort.Location = new System.Drawing.Point(770, 210);
            this.txtSmokeTCPIPPort.Name = "txtSmokeTCPIPPort";
            this.txtSmokeTCPIPPort.Size = new System.Drawing.Size(90, 24);
            this.txtSmokeTCPIPPort.TabIndex = 27;
            // 
            // label174
            // 
            this.label174.AutoSize = true;
            this.label174.Location = new System.Drawing.Point(670, 244);
            this.label174.Name = "label174";
            this.label174.TabIndex = 28;
            this.label174.Text = "WiFi channel:";
            // 
            // txtSmokeWiFiCh
            // 
            this.txtSmokeWiFiCh.Location = new System.Drawing.Point(770, 240);
            this.txtSmokeWiFiCh.Name = "txtSmokeWiFiCh";
            this.txtSmokeWiFiCh.Size = new System.Drawing.Size(90, 24);
            this.txtSmokeWiFiCh.TabIndex = 29;
            // 
            // chkSmokeMACAddr
            // 
            this.chkSmokeMACAddr.Location = new System.Drawing.Point(670, 270);
            this.chkSmokeMACAddr.Name = "chkSmokeMACAddr";
            this.chkSmokeMACAddr.Size = new System.Drawing.Size(200, 24);
            this.chkSmokeMACAddr.TabIndex = 30;
            this.chkSmokeMACAddr.Text = "Assign new MAC address";
            this.chkSmokeMACAddr.UseVisualStyleBackColor = true;
            // 
            // btnSmokeWiFiDefault
            // 
            this.btnSmokeWiFiDefault.Location = new System.Drawing.Point(450, 320);
            this.btnSmokeWiFiDefault.Name = "btnSmokeWiFiDefault";
            this.btnSmokeWiFiDefault.Size = new System.Drawing.Size(100, 30);
            this.btnSmokeWiFiDefault.TabIndex = 31;
            this.btnSmokeWiFiDefault.Text = "Default";
            this.btnSmokeWiFiDefault.UseVisualStyleBackColor = true;
            // 
            // btnSmokeWiFiSave
            // 
            this.btnSmokeWiFiSave.Location = new System.Drawing.Point(555, 320);
            this.btnSmokeWiFiSave.Name = "btnSmokeWiFiSave";
            this.btnSmokeWiFiSave.Size = new System.Drawing.Size(100, 30);
            this.btnSmokeWiFiSave.TabIndex = 32;
            this.btnSmokeWiFiSave.Text = "Save";
            this.btnSmokeWiFiSave.UseVisualStyleBackColor = true;
            // 
            // btnSmokeWiFiReload
            // 
            this.btnSmokeWiFiReload.Location = new System.Drawing.Point(660, 320);
            this.btnSmokeWiFiReload.Name = "btnSmokeWiFiReload";
            this.btnSmokeWiFiReload.Size = new System.Drawing.Size(100, 30);
            this.btnSmokeWiFiReload.TabIndex = 33;
            this.btnSmokeWiFiReload.Text = "Reload";
            this.btnSmokeWiFiReload.UseVisualStyleBackColor = true;
            // 
            // btnSmokeWiFiRestart
            // 
            this.btnSmokeWiFiRestart.Location = new System.Drawing.Point(765, 320);
            this.btnSmokeWiFiRestart.Name = "btnSmokeWiFiRestart";
            this.btnSmokeWiFiRestart.Size = new System.Drawing.Size(100, 30);
            this.btnSmokeWiFiRestart.TabIndex = 34;
            this.btnSmokeWiFiRestart.Text = "Restart";
            this.btnSmokeWiFiRestart.UseVisualStyleBackColor = true;
            // 
            // panAbtMain
            // 
            this.panAbtMain.Controls.Add(this.lAbtTitle);
            this.panAbtMain.Controls.Add(this.lAbtModel);
            this.panAbtMain.Controls.Add(this.lAbtVersion);
            this.panAbtMain.Controls.Add(this.lAbtBuildDate);
            this.panAbtMain.Controls.Add(this.lAbtCrc);
            this.panAbtMain.Controls.Add(this.lAbtCopyright);
            this.panAbtMain.Controls.Add(this.lnkAbtWebsite);
            this.panAbtMain.Controls.Add(this.groupBox5);
            this.panAbtMain.Location = new System.Drawing.Point(150, 40);
            this.panAbtMain.Name = "panAbtMain";
            this.panAbtMain.Size = new System.Drawing.Size(600, 470);
            this.panAbtMain.TabIndex = 0;
            // 
            // lAbtTitle
            // 
            this.lAbtTitle.Font = new System.Drawing.Font("Microsoft Sans Serif", 16F, System.Drawing.FontStyle.Bold);
            this.lAbtTitle.AutoSize = true;
            this.lAbtTitle.Location = new System.Drawing.Point(10, 10);
            this.lAbtTitle.Name = "lAbtTitle";
            this.lAbtTitle.TabIndex = 0;
            this.lAbtTitle.Text = "";
            // 
            // lAbtModel
            // 
            this.lAbtModel.AutoSize = true;
            this.lAbtModel.Location = new System.Drawing.Point(10, 50);
            this.lAbtModel.Name = "lAbtModel";
            this.lAbtModel.TabIndex = 1;
            this.lAbtModel.Text = "";
            // 
            // lAbtVersion
            // 
            this.lAbtVersion.AutoSize = true;
            this.lAbtVersion.Location = new System.Drawing.Point(10, 74);
            this.lAbtVersion.Name = "lAbtVersion";
            this.lAbtVersion.TabIndex = 2;
            this.lAbtVersion.Text = "";
            // 
            // lAbtBuildDate
            // 
            this.lAbtBuildDate.AutoSize = true;
            this.lAbtBuildDate.Location = new System.Drawing.Point(10, 98);
            this.lAbtBuildDate.Name = "lAbtBuildDate";
            this.lAbtBuildDate.TabIndex = 3;
            this.lAbtBuildDate.Text = "";
            // 
            // lAbtCrc
            // 
            this.lAbtCrc.AutoSize = true;
            this.lAbtCrc.Location = new System.Drawing.Point(10, 122);
            this.lAbtCrc.Name = "lAbtCrc";
            this.lAbtCrc.TabIndex = 4;
            this.lAbtCrc.Text = "";
            // 
            // lAbtCopyright
            // 
            this.lAbtCopyright.AutoSize = true;
            this.lAbtCopyright.Location = new System.Drawing.Point(10, 146);
            this.lAbtCopyright.Name = "lAbtCopyright";
            this.lAbtCopyright.TabIndex = 5;
            this.lAbtCopyright.Text = "";
            // 
            // lnkAbtWebsite
            // 
            this.lnkAbtWebsite.AutoSize = true;
            this.lnkAbtWebsite.Location = new System.Drawing.Point(10, 186);
            this.lnkAbtWebsite.Name = "lnkAbtWebsite";
            this.lnkAbtWebsite.TabIndex = 6;
            this.lnkAbtWebsite.Text = "www.contoso.example";
            this.lnkAbtWebsite.TabStop = true;
            // 
            // groupBox5
            // 
            this.groupBox5.Controls.Add(this.lvAbtDevices);
            this.groupBox5.Controls.Add(this.btnAbtAddLic);
            this.groupBox5.Location = new System.Drawing.Point(10, 214);
            this.groupBox5.Name = "groupBox5";
            this.groupBox5.Size = new System.Drawing.Size(580, 246);
            this.groupBox5.TabIndex = 7;
            this.groupBox5.Text = "Licensed devices";
            // 
            // lvAbtDevices
            // 
            this.lvAbtDevices.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
                        this.columnHeader20,
                        this.columnHeader21});
            this.lvAbtDevices.FullRowSelect = true;
            this.lvAbtDevices.HideSelection = false;
            this.lvAbtDevices.MultiSelect = false;
            this.lvAbtDevices.UseCompatibleStateImageBehavior = false;
            this.lvAbtDevices.View = System.Windows.Forms.View.Details;
            this.lvAbtDevices.Location = new System.Drawing.Point(10, 22);
            this.lvAbtDevices.Name = "lvAbtDevices";
            this.lvAbtDevices.Size = new System.Drawing.Size(560, 170);
            this.lvAbtDevices.TabIndex = 0;
            // 
            // btnAbtAddLic
            // 
            this.btnAbtAddLic.Location = new System.Drawing.Point(10, 200);
            this.btnAbtAddLic.Name = "btnAbtAddLic";
            this.btnAbtAddLic.Size = new System.Drawing.Size(150, 34);
            this.btnAbtAddLic.TabIndex = 1;
            this.btnAbtAddLic.Text = "Add licence";
            this.btnAbtAddLic.UseVisualStyleBackColor = true;
            // 
            // columnHeader1
            // 
            this.columnHeader1.Text = "Item";
            this.columnHeader1.Width = 150;
            // 
            // columnHeader2
            // 
            this.columnHeader2.Text = "Value";
            this.columnHeader2.Width = 220;
            // 
            // columnHeader3
            // 
            this.columnHeader3.Text = "Item";
            this.columnHeader3.Width = 150;
            // 
            // columnHeader4
            // 
            this.columnHeader4.Text = "Value";
            this.columnHeader4.Width = 220;
            // 
            // columnHeader5
            // 
            this.columnHeader5.Text = "No.";
            this.columnHeader5.Width = 50;
            // 
            // columnHeader6
            // 
            this.columnHeader6.Text = "Test";
            this.columnHeader6.Width = 180;
            // 
            // columnHeader7
            // 
            this.columnHeader7.Text = "Customer";
            this.columnHeader7.Width = 150;
            // 
            // columnHeader8
            // 
            this.columnHeader8.Text = "Rego";
            this.columnHeader8.Width = 100;
            // 
            // columnHeader9
            // 
            this.columnHeader9.Text = "Examiner";
            this.columnHeader9.Width = 120;
            // 
            // columnHeader10
            // 
            this.columnHeader10.Text = "Date";
            this.columnHeader10.Width = 140;
            // 
            // columnHeader11
            // 
            this.columnHeader11.Text = "Result";
            this.columnHeader11.Width = 80;
            // 
            // columnHeader12
            // 
            this.columnHeader12.Text = "Limit";
            this.columnHeader12.Width = 160;
            // 
            // columnHeader13
            // 
            this.columnHeader13.Text = "Idle";
            this.columnHeader13.Width = 130;
            // 
            // columnHeader14
            // 
            this.columnHeader14.Text = "Fast Idle";
            this.columnHeader14.Width = 130;
            // 
            // columnHeader15
            // 
            this.columnHeader15.Text = "No.";
            this.columnHeader15.Width = 50;
            // 
            // columnHeader16
            // 
            this.columnHeader16.Text = "ID";
            this.columnHeader16.Width = 120;
            // 
            // columnHeader17
            // 
            this.columnHeader17.Text = "First name";
            this.columnHeader17.Width = 150;
            // 
            // columnHeader18
            // 
            this.columnHeader18.Text = "Last name";
            this.columnHeader18.Width = 150;
            // 
            // columnHeader19
            // 
            this.columnHeader19.Text = "Last test";
            this.columnHeader19.Width = 120;
            // 
            // columnHeader20
            // 
            this.columnHeader20.Text = "Serial No.";
            this.columnHeader20.Width = 150;
            // 
            // columnHeader21
            // 
            this.columnHeader21.Text = "Activation code";
            this.columnHeader21.Width = 380;
            // 
            // tsslStatus
            // 
            this.tsslStatus.Name = "tsslStatus";
            this.tsslStatus.Size = new System.Drawing.Size(0, 17);
            this.tsslStatus.Text = "";
            // 
            // menuVehicles
            // 
            this.menuVehicles.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
                        this.mnuVehiclesAddNewMake,
                        this.mnuVehiclesAddNewModel,
                        this.mnuVehiclesAddNewSeries,
                        this.mnuVehiclesEdit,
                        this.mnuVehiclesDelete,
                        this.mnuVehiclesProperties});
            this.menuVehicles.Name = "menuVehicles";
            this.menuVehicles.Size = new System.Drawing.Size(180, 136);
            // 
            // mnuVehiclesAddNewMake
            // 
            this.mnuVehiclesAddNewMake.Name = "mnuVehiclesAddNewMake";
            this.mnuVehiclesAddNewMake.Size = new System.Drawing.Size(179, 22);
            this.mnuVehiclesAddNewMake.Text = "Add new make";
            // 
            // mnuVehiclesAddNewModel
            // 
            this.mnuVehiclesAddNewModel.Name = "mnuVehiclesAddNewModel";
            this.mnuVehiclesAddNewModel.Size = new System.Drawing.Size(179, 22);
            this.mnuVehiclesAddNewModel.Text = "Add new model";
            // 
            // mnuVehiclesAddNewSeries
            // 
            this.mnuVehiclesAddNewSeries.Name = "mnuVehiclesAddNewSeries";
            this.mnuVehiclesAddNewSeries.Size = new System.Drawing.Size(179, 22);
            this.mnuVehiclesAddNewSeries.Text = "Add new series";
            // 
            // mnuVehiclesEdit
            // 
            this.mnuVehiclesEdit.Name = "mnuVehiclesEdit";
            this.mnuVehiclesEdit.Size = new System.Drawing.Size(179, 22);
            this.mnuVehiclesEdit.Text = "Edit";
            // 
            // mnuVehiclesDelete
            // 
            this.mnuVehiclesDelete.Name = "mnuVehiclesDelete";
            this.mnuVehiclesDelete.Size = new System.Drawing.Size(179, 22);
            this.mnuVehiclesDelete.Text = "Delete";
            // 
            // mnuVehiclesProperties
            // 
            this.mnuVehiclesProperties.Name = "mnuVehiclesProperties";
            this.mnuVehiclesProperties.Size = new System.Drawing.Size(179, 22);
            this.mnuVehiclesProperties.Text = "Properties";
            // 
            // menuLicense
            // 
            this.menuLicense.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
                        this.menuLicenseAdd});
            this.menuLicense.Name = "menuLicense";
            this.menuLicense.Size = new System.Drawing.Size(180, 26);
            // 
            // menuLicenseAdd
            // 
            this.menuLicenseAdd.Name = "menuLicenseAdd";
            this.menuLicenseAdd.Size = new System.Drawing.Size(179, 22);
            this.menuLicenseAdd.Text = "Add licence...";
            // 
            // OpenFileDialog1
            // 
            this.OpenFileDialog1.FileName = "";
            // 
            // OpenFileDialog2
            // 
            this.OpenFileDialog2.FileName = "";
            this.OpenFileDialog2.Filter = "Certificate Files|*.properties;*.pem;*.crt;*.key|All Files|*.*";
            this.OpenFileDialog2.Multiselect = true;
            // 
            // SaveFileDialog1
            // 
            this.SaveFileDialog1.FileName = "";
            // 
            // tmrConRefresh
            // 
            this.tmrConRefresh.Interval = 500;
            // 
            // frmMainNew
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(1024, 700);
            this.Controls.Add(this.tabsMain);
            this.Controls.Add(this.pbSideBar);
            this.Controls.Add(this.stsMain);
            this.MinimumSize = new System.Drawing.Size(800, 600);
            this.Name = "frmMainNew";
            this.Text = "AutoGas";
            this.Load += new System.EventHandler(this.frmMainNew_Load);
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.frmMainNew_FormClosing);
            this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.frmMainNew_FormClosed);
            this.tabsMain.SizeChanged += new System.EventHandler(this.tabsMain_SizeChanged);
            this.pbSideBar.Paint += new System.Windows.Forms.PaintEventHandler(this.pbSideBar_Paint);
            this.pbSideBar.MouseClick += new System.Windows.Forms.MouseEventHandler(this.pbSideBar_MouseClick);
            this.pbSideBar.Resize += new System.EventHandler(this.pbSideBar_Resize);
            this.pbHomIcons.Paint += new System.Windows.Forms.PaintEventHandler(this.pbHomIcons_Paint);
            this.pbHomIcons.MouseClick += new System.Windows.Forms.MouseEventHandler(this.pbHomIcons_MouseClick);
            this.pbHomIcons.Resize += new System.EventHandler(this.pbHomIcons_Resize);
            this.menuVehicles.ResumeLayout(false);
            this.menuLicense.ResumeLayout(false);
            this.groupBox5.ResumeLayout(false);
            this.groupBox5.PerformLayout();
            this.panAbtMain.ResumeLayout(false);
            this.panAbtMain.PerformLayout();
            this.gbSmokeGateway.ResumeLayout(false);
            this.gbSmokeGateway.PerformLayout();
            this.gbSmokeMask.ResumeLayout(false);
            this.gbSmokeMask.PerformLayout();
            this.gbSmokeIP.ResumeLayout(false);
            this.gbSmokeIP.PerformLayout();
            this.gbSmokeTCP.ResumeLayout(false);
            this.gbSmokeTCP.PerformLayout();
            this.gbSmokeWiFi.ResumeLayout(false);
            this.gbSmokeWiFi.PerformLayout();
            this.gbGateway.ResumeLayout(false);
            this.gbGateway.PerformLayout();
            this.gbMask.ResumeLayout(false);
            this.gbMask.PerformLayout();
            this.gbIP.ResumeLayout(false);
            this.gbIP.PerformLayout();
            this.groupBox13.ResumeLayout(false);
            this.groupBox13.PerformLayout();
            this.tabOptWiFiSettings.ResumeLayout(false);
            this.tabOptWiFiSettings.PerformLayout();
            this.tabOptMTSKeys.ResumeLayout(false);
            this.tabOptMTSKeys.PerformLayout();
            this.tabOptVosaInterface.ResumeLayout(false);
            this.tabOptVosaInterface.PerformLayout();
            this.tabOptWebCam.ResumeLayout(false);
            this.tabOptWebCam.PerformLayout();
            this.tabOptSmokeMeter.ResumeLayout(false);
            this.tabOptSmokeMeter.PerformLayout();
            this.tabOptVTS.ResumeLayout(false);
            this.tabOptVTS.PerformLayout();
            this.tabOptReport.ResumeLayout(false);
            this.tabOptReport.PerformLayout();
            this.tabOptExaminers.ResumeLayout(false);
            this.tabOptExaminers.PerformLayout();
            this.tabOptVehTypes.ResumeLayout(false);
            this.tabOptVehTypes.PerformLayout();
            this.tabOptTestParam.ResumeLayout(false);
            this.tabOptTestParam.PerformLayout();
            this.tabOptGeneral.ResumeLayout(false);
            this.tabOptGeneral.PerformLayout();
            this.tabsOption.ResumeLayout(false);
            this.panOptMain.ResumeLayout(false);
            this.panOptMain.PerformLayout();
            this.panIdxBottom.ResumeLayout(false);
            this.panIdxBottom.PerformLayout();
            this.panIdxFilter.ResumeLayout(false);
            this.panIdxFilter.PerformLayout();
            this.panIdxMain.ResumeLayout(false);
            this.panIdxMain.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pbRptSnap)).EndInit();
            this.panTestProcSmokeData.ResumeLayout(false);
            this.panTestProcSmokeData.PerformLayout();
            this.panTestProcGraphs.ResumeLayout(false);
            this.panTestProcGraphs.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pbNtVdWebcam)).EndInit();
            this.panNtEngType.ResumeLayout(false);
            this.panNtEngType.PerformLayout();
            this.panNtRpmType.ResumeLayout(false);
            this.panNtRpmType.PerformLayout();
            this.panNtFuelType.ResumeLayout(false);
            this.panNtFuelType.PerformLayout();
            this.panNtVehType.ResumeLayout(false);
            this.panNtVehType.PerformLayout();
            this.panNtLocalOrMTS.ResumeLayout(false);
            this.panNtLocalOrMTS.PerformLayout();
            this.panNtNewRepeat.ResumeLayout(false);
            this.panNtNewRepeat.PerformLayout();
            this.panNtTestType.ResumeLayout(false);
            this.panNtTestType.PerformLayout();
            this.tabNtVehicleDetail.ResumeLayout(false);
            this.tabNtVehicleDetail.PerformLayout();
            this.tabNtEngType.ResumeLayout(false);
            this.tabNtEngType.PerformLayout();
            this.tabNtRpmType.ResumeLayout(false);
            this.tabNtRpmType.PerformLayout();
            this.tabNtFuelType.ResumeLayout(false);
            this.tabNtFuelType.PerformLayout();
            this.tabNtVehicleType.ResumeLayout(false);
            this.tabNtVehicleType.PerformLayout();
            this.tabNtLocalOrMTS.ResumeLayout(false);
            this.tabNtLocalOrMTS.PerformLayout();
            this.tabNtNewRepeat.ResumeLayout(false);
            this.tabNtNewRepeat.PerformLayout();
            this.tabNtTestType.ResumeLayout(false);
            this.tabNtTestType.PerformLayout();
            this.tabsNewTest.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox12)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox11)).EndInit();
            this.panInitializing.ResumeLayout(false);
            this.panInitializing.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pbConSmokeSide)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.pbConArrows)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.pbConGasSide)).EndInit();
            this.gbIPAddr2.ResumeLayout(false);
            this.gbIPAddr2.PerformLayout();
            this.gbIPAddr.ResumeLayout(false);
            this.gbIPAddr.PerformLayout();
            this.panConMain.ResumeLayout(false);
            this.panConMain.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pbHomIcons)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.pbHomDevice)).EndInit();
            this.pageAbout.ResumeLayout(false);
            this.pageAbout.PerformLayout();
            this.pageOptions.ResumeLayout(false);
            this.pageOptions.PerformLayout();
            this.pageIndex.ResumeLayout(false);
            this.pageIndex.PerformLayout();
            this.pageReport.ResumeLayout(false);
            this.pageReport.PerformLayout();
            this.pageTestProc.ResumeLayout(false);
            this.pageTestProc.PerformLayout();
            this.pageTestNew.ResumeLayout(false);
            this.pageTestNew.PerformLayout();
            this.pageInitialising.ResumeLayout(false);
            this.pageInitialising.PerformLayout();
            this.pageConnection.ResumeLayout(false);
            this.pageConnection.PerformLayout();
            this.pageHome.ResumeLayout(false);
            this.pageHome.PerformLayout();
            this.stsMain.ResumeLayout(false);
            this.stsMain.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pbSideBar)).EndInit();
            this.tabsMain.ResumeLayout(false);
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        #endregion

        private System.Windows.Forms.TabControl tabsMain;
        private System.Windows.Forms.PictureBox pbSideBar;
        private System.Windows.Forms.StatusStrip stsMain;
        public System.Windows.Forms.TabPage pageHome;
        public System.Windows.Forms.TabPage pageConnection;
        public System.Windows.Forms.TabPage pageInitialising;
        public System.Windows.Forms.TabPage pageTestNew;
        public System.Windows.Forms.TabPage pageTestProc;
        public System.Windows.Forms.TabPage pageReport;
        public System.Windows.Forms.TabPage pageIndex;
        public System.Windows.Forms.TabPage pageOptions;
        public System.Windows.Forms.TabPage pageAbout;
        public System.Windows.Forms.PictureBox pbHomDevice;
        public System.Windows.Forms.PictureBox pbHomIcons;
        public System.Windows.Forms.Panel panConMain;
        public System.Windows.Forms.Button btnConGas;
        public System.Windows.Forms.Button btnConSmoke;
        public System.Windows.Forms.Button btnConCombo;
        public System.Windows.Forms.RadioButton rbConRS232;
        public System.Windows.Forms.RadioButton rbConWiFi;
        public System.Windows.Forms.RadioButton rbConBoth;
        public System.Windows.Forms.Label label143;
        public System.Windows.Forms.ComboBox cbConDevice;
        public System.Windows.Forms.Label label8;
        public System.Windows.Forms.ComboBox cbConRS232;
        private System.Windows.Forms.Label labelConBaud;
        public System.Windows.Forms.ComboBox cbConRS232Baud;
        public System.Windows.Forms.Label label34;
        public System.Windows.Forms.ComboBox cbConRS232_2;
        private System.Windows.Forms.Label labelConBaud2;
        public System.Windows.Forms.ComboBox cbConRS232Baud2;
        private System.Windows.Forms.Label labelConWiFiMode;
        public System.Windows.Forms.ComboBox cbConWiFiMode;
        private System.Windows.Forms.Label labelConNetName;
        public System.Windows.Forms.ComboBox cbConNetName;
        public System.Windows.Forms.Label label120;
        public System.Windows.Forms.GroupBox gbIPAddr;
        public System.Windows.Forms.TextBox IPAddr1;
        public System.Windows.Forms.TextBox IPAddr2;
        public System.Windows.Forms.TextBox IPAddr3;
        public System.Windows.Forms.TextBox IPAddr4;
        public System.Windows.Forms.Label label20;
        public System.Windows.Forms.Label label121;
        public System.Windows.Forms.GroupBox gbIPAddr2;
        public System.Windows.Forms.TextBox IPAddr2_1;
        public System.Windows.Forms.TextBox IPAddr2_2;
        public System.Windows.Forms.TextBox IPAddr2_3;
        public System.Windows.Forms.TextBox IPAddr2_4;
        public System.Windows.Forms.PictureBox pbConGasSide;
        public System.Windows.Forms.PictureBox pbConArrows;
        public System.Windows.Forms.PictureBox pbConSmokeSide;
        public System.Windows.Forms.ProgressBar pbConStatus;
        public System.Windows.Forms.Label lblStatus;
        public System.Windows.Forms.Button btnConConnect;
        public System.Windows.Forms.Button btnConOffline;
        public System.Windows.Forms.Panel panInitializing;
        public System.Windows.Forms.Label lblInitStatus;
        public System.Windows.Forms.PictureBox pictureBox11;
        public System.Windows.Forms.Label lblPrimary;
        public System.Windows.Forms.ListView lvInitGasInfo;
        public System.Windows.Forms.PictureBox pictureBox12;
        public System.Windows.Forms.Label lblSecondary;
        public System.Windows.Forms.ListView lvInitSmokeInfo;
        public System.Windows.Forms.TabControl tabsNewTest;
        public System.Windows.Forms.TabPage tabNtTestType;
        public System.Windows.Forms.TabPage tabNtNewRepeat;
        public System.Windows.Forms.TabPage tabNtLocalOrMTS;
        public System.Windows.Forms.TabPage tabNtVehicleType;
        public System.Windows.Forms.TabPage tabNtFuelType;
        public System.Windows.Forms.TabPage tabNtRpmType;
        public System.Windows.Forms.TabPage tabNtEngType;
        public System.Windows.Forms.TabPage tabNtVehicleDetail;
        public System.Windows.Forms.Panel panNtTestType;
        private System.Windows.Forms.Label lblNtTestTypeTitle;
        public System.Windows.Forms.Button btnNtTtGasTest;
        public System.Windows.Forms.Button btnNtTtSmokeTest;
        public System.Windows.Forms.Button btnNtTtCombo;
        public System.Windows.Forms.Panel panNtNewRepeat;
        private System.Windows.Forms.Label lblNtNewRepeatTitle;
        public System.Windows.Forms.Button btnNtNrStartNew;
        public System.Windows.Forms.Button btnNtNrRepeat;
        public System.Windows.Forms.Panel panNtLocalOrMTS;
        private System.Windows.Forms.Label lblNtLocalOrMTSTitle;
        public System.Windows.Forms.Button btnNtLmLocal;
        public System.Windows.Forms.Button btnNtLmMTS;
        public System.Windows.Forms.Panel panNtVehType;
        private System.Windows.Forms.Label labelNtVtExaminer;
        public System.Windows.Forms.ComboBox cbNtVtExaminer;
        public System.Windows.Forms.Button btnNtVtCar;
        public System.Windows.Forms.Button btnNtVtTruck;
        public System.Windows.Forms.Panel panNtFuelType;
        private System.Windows.Forms.Label lblNtFuelTypeTitle;
        public System.Windows.Forms.Button btnNtFtPetrol;
        public System.Windows.Forms.Button btnNtFtDiesel;
        public System.Windows.Forms.Button btnNtFtLPG;
        public System.Windows.Forms.Button btnNtFtCNG;
        public System.Windows.Forms.Panel panNtRpmType;
        private System.Windows.Forms.Label lblNtRpmTypeTitle;
        public System.Windows.Forms.Button btnNtRtInductive;
        public System.Windows.Forms.Button btnNtRtBatt;
        public System.Windows.Forms.Button btnNtRtAccel;
        public System.Windows.Forms.Button btnNtRtObd;
        public System.Windows.Forms.Button btnNtRtManual;
        public System.Windows.Forms.Panel panNtEngType;
        private System.Windows.Forms.Label lblNtEngTypeTitle;
        public System.Windows.Forms.Button btnNtEtNonturbo;
        public System.Windows.Forms.Button btnNtEtTurbo;
        public System.Windows.Forms.Label lblNtVdRego;
        public System.Windows.Forms.TextBox txtNtVdRego;
        private System.Windows.Forms.Label labelNtVdVin;
        public System.Windows.Forms.TextBox txtNtVdVin;
        private System.Windows.Forms.Label labelNtVdCustomer;
        public System.Windows.Forms.TextBox txtNtVdCustomer;
        private System.Windows.Forms.Label labelNtVdYear;
        public System.Windows.Forms.ComboBox cbNtVdYear;
        private System.Windows.Forms.Label labelNtVdMonth;
        public System.Windows.Forms.ComboBox cbNtVdMonth;
        private System.Windows.Forms.Label labelNtVdMake;
        public System.Windows.Forms.ComboBox cbNtVdMake;
        private System.Windows.Forms.Label labelNtVdModel;
        public System.Windows.Forms.ComboBox cbNtVdModel;
        private System.Windows.Forms.Label labelNtVdSeries;
        public System.Windows.Forms.ComboBox cbNtVdSeries;
        private System.Windows.Forms.Label labelNtVdBody;
        public System.Windows.Forms.ComboBox cbNtVdBody;
        private System.Windows.Forms.Label labelNtVdColor;
        public System.Windows.Forms.ComboBox cbNtVdColor;
        private System.Windows.Forms.Label labelNtVdEngineL;
        public System.Windows.Forms.TextBox txtNtVdEngineL;
        private System.Windows.Forms.Label labelNtVdOdo;
        public System.Windows.Forms.TextBox txtNtVdOdo;
        public System.Windows.Forms.ComboBox cbNtVdOdoType;
        private System.Windows.Forms.Label labelNtVdCylinders;
        public System.Windows.Forms.ComboBox cbNtVdCylinders;
        public System.Windows.Forms.CheckBox chkNtVdCorrelation;
        public System.Windows.Forms.PictureBox pbNtVdWebcam;
        public System.Windows.Forms.Label label112;
        public System.Windows.Forms.LinkLabel lnkNtVdShowLimits;
        public System.Windows.Forms.Label labelMfgPlate;
        public System.Windows.Forms.CheckBox cbMfgPlate;
        public System.Windows.Forms.Label labelMfgPlateValue;
        public System.Windows.Forms.TextBox txtMfgPlateValue;
        public System.Windows.Forms.Label labelPrintOutMsg;
        public System.Windows.Forms.ComboBox cbPrintOutMsg;
        public System.Windows.Forms.Button btnVhDetailsClear;
        public System.Windows.Forms.Button btnNtVdBegin;
        public System.Windows.Forms.Label lTestProcInstruction;
        public System.Windows.Forms.Label lTestProcCountDown;
        public System.Windows.Forms.ListBox lbTestProcOverview;
        public System.Windows.Forms.Panel panTestProcGraphs;
        public System.Windows.Forms.Panel panTestProcSmokeData;
        public System.Windows.Forms.WebBrowser wbRptView;
        public ZedGraph.ZedGraphControl zgRptGasBar;
        public ZedGraph.ZedGraphControl zgRptSmokeGraph;
        public System.Windows.Forms.PictureBox pbRptSnap;
        public System.Windows.Forms.Panel panIdxMain;
        public System.Windows.Forms.Panel panIdxFilter;
        private System.Windows.Forms.Label labelIdxRego;
        public System.Windows.Forms.TextBox txtIdxFilterRego;
        private System.Windows.Forms.Label labelIdxCustomer;
        public System.Windows.Forms.TextBox txtIdxFilterCustomer;
        private System.Windows.Forms.Label labelIdxFrom;
        public System.Windows.Forms.DateTimePicker dateIdxFilterFrom;
        private System.Windows.Forms.Label labelIdxTo;
        public System.Windows.Forms.DateTimePicker dateIdxFilterTo;
        public System.Windows.Forms.Button btnIdxFilter;
        public System.Windows.Forms.Button btnIdxClear;
        private System.Windows.Forms.Label labelIdxTotal;
        public System.Windows.Forms.Label lblIdxTotalTests;
        public System.Windows.Forms.ListView lvIdxReports;
        public System.Windows.Forms.Panel panIdxBottom;
        public System.Windows.Forms.Button btnIdxShowReport;
        public System.Windows.Forms.Button btnIdxExportReport;
        public System.Windows.Forms.Button btnIdxImportReport;
        public System.Windows.Forms.Button btnIdxRefresh;
        public System.Windows.Forms.Button btnIdxSynchronise;
        public System.Windows.Forms.Button btnIdxClose;
        public System.Windows.Forms.Panel panOptMain;
        public System.Windows.Forms.TabControl tabsOption;
        public System.Windows.Forms.TabPage tabOptGeneral;
        public System.Windows.Forms.TabPage tabOptTestParam;
        public System.Windows.Forms.TabPage tabOptVehTypes;
        public System.Windows.Forms.TabPage tabOptExaminers;
        public System.Windows.Forms.TabPage tabOptReport;
        public System.Windows.Forms.TabPage tabOptVTS;
        public System.Windows.Forms.TabPage tabOptSmokeMeter;
        public System.Windows.Forms.TabPage tabOptWebCam;
        public System.Windows.Forms.TabPage tabOptVosaInterface;
        public System.Windows.Forms.TabPage tabOptMTSKeys;
        public System.Windows.Forms.TabPage tabOptWiFiSettings;
        private System.Windows.Forms.Label labelOptGenUnits;
        public System.Windows.Forms.ComboBox cbOptGenUnits;
        private System.Windows.Forms.Label labelOptGenUnitOdometer;
        public System.Windows.Forms.ComboBox cbOptGenUnitOdometer;
        public System.Windows.Forms.CheckBox chkOptGenCoAsPPM;
        private System.Windows.Forms.Label labelOptGenTemplate;
        public System.Windows.Forms.TextBox txtOptGenTemplateFileTest;
        public System.Windows.Forms.Button btnObtGenTemplateFileTestBrowse;
        public System.Windows.Forms.Button cbOptGenSyncTime;
        public System.Windows.Forms.Button cbOptGenLeakTest;
        public System.Windows.Forms.Button btnCalibInstallO2;
        public System.Windows.Forms.Button btnObtGenDefaultSettings;
        public System.Windows.Forms.CheckBox chkOptTestLimitForce;
        public System.Windows.Forms.CheckBox chkOptTestEnableDieselGasTest;
        public System.Windows.Forms.ListView lvOptTestLimits;
        public System.Windows.Forms.Button btnOptTestLimitEdit;
        private System.Windows.Forms.Label labelOptTestRespInitIdle;
        public System.Windows.Forms.ComboBox cbOptTestRespTimeInitIdle;
        private System.Windows.Forms.Label labelOptTestRespFastIdle;
        public System.Windows.Forms.ComboBox cbOptTestRespTimeFastIdle;
        private System.Windows.Forms.Label labelOptTestRespIdle;
        public System.Windows.Forms.ComboBox cbOptTestRespTimeIdle;
        private System.Windows.Forms.Label labelOptTestPrelude;
        public System.Windows.Forms.ComboBox cbOptTestPreludeTime;
        public System.Windows.Forms.CheckBox chkOptTestSkipInitIdle;
        public System.Windows.Forms.CheckBox chkOptTestPerform2ndFastIdle;
        public System.Windows.Forms.CheckBox chkOptTestSkipOilTemp;
        public System.Windows.Forms.TreeView tvOptVehicles;
        public System.Windows.Forms.Button btnOptVehiclesAdd;
        public System.Windows.Forms.Button btnOptVehiclesEdit;
        public System.Windows.Forms.Button btnOptVehiclesDel;
        public System.Windows.Forms.Button btnOptUpdateVehicleDb;
        public System.Windows.Forms.ListView lvOptExaminers;
        public System.Windows.Forms.Button btnOptExaminerAdd;
        public System.Windows.Forms.Button btnOptExaminerEdit;
        public System.Windows.Forms.Button btnOptExaminerDel;
        public System.Windows.Forms.CheckBox ckOptReportVIN;
        public System.Windows.Forms.CheckBox ckOptReportYoM;
        public System.Windows.Forms.CheckBox ckOptReportBody;
        public System.Windows.Forms.CheckBox ckOptReportEngineCC;
        public System.Windows.Forms.CheckBox ckOptReportLambda;
        public System.Windows.Forms.CheckBox ckOptReportAfr;
        public System.Windows.Forms.CheckBox ckOptReportOilTemp;
        public System.Windows.Forms.CheckBox ckOptReportShowCylinders;
        public System.Windows.Forms.CheckBox ckOptReportShowGraphs;
        public System.Windows.Forms.CheckBox ckOptReportShowGraphLimit;
        public System.Windows.Forms.CheckBox ckOptReportShowVts;
        private System.Windows.Forms.Label labelOptVTSName;
        public System.Windows.Forms.TextBox txtOptVTSName;
        private System.Windows.Forms.Label labelOptVTSAddr;
        public System.Windows.Forms.TextBox txtOptVTSAddr;
        private System.Windows.Forms.Label labelOptVTSNumber;
        public System.Windows.Forms.TextBox txtOptVTSNumber;
        private System.Windows.Forms.Label labelOptSmokUnit;
        public System.Windows.Forms.ComboBox cbOptSmokUnit;
        public System.Windows.Forms.CheckBox ckOptSmokWeeklyCheck;
        private System.Windows.Forms.Label labelWCFilterOpacity;
        public System.Windows.Forms.TextBox txtWCFilterOpacity;
        private System.Windows.Forms.Label labelWCFilterAbsorption;
        public System.Windows.Forms.TextBox txtWCFilterAbsorption;
        public System.Windows.Forms.Button btnOptSmokPair;
        public System.Windows.Forms.CheckBox ckOptWebCam;
        private System.Windows.Forms.Label labelOptWebCam;
        public System.Windows.Forms.ComboBox cbOptWebCam;
        public System.Windows.Forms.CheckBox chkOptVosaGasEnable;
        private System.Windows.Forms.Label labelOptVosaGasPort;
        public System.Windows.Forms.ComboBox cbOptVosaGasPort;
        public System.Windows.Forms.CheckBox chkOptVosaSmokeEnable;
        private System.Windows.Forms.Label labelOptVosaSmokePort;
        public System.Windows.Forms.ComboBox cbOptVosaSmokePort;
        private System.Windows.Forms.Label labelOptMTSKeys;
        public System.Windows.Forms.Button btnOptMTSKeysBrowse;
        public System.Windows.Forms.Button btnOptMTSKeysInstall;
        private System.Windows.Forms.Label labelWCTitle;
        private System.Windows.Forms.Label labelWCWiFiMode;
        public System.Windows.Forms.ComboBox cbWCWiFiMode;
        private System.Windows.Forms.Label labelWCSSID;
        public System.Windows.Forms.ComboBox cbWCSSID;
        public System.Windows.Forms.GroupBox groupBox13;
        public System.Windows.Forms.Label label137;
        public System.Windows.Forms.ComboBox cbWCSecureType;
        public System.Windows.Forms.Label label138;
        public System.Windows.Forms.TextBox txtWCPassword;
        public System.Windows.Forms.GroupBox gbIP;
        public System.Windows.Forms.TextBox IP1;
        public System.Windows.Forms.TextBox IP2;
        public System.Windows.Forms.TextBox IP3;
        public System.Windows.Forms.TextBox IP4;
        public System.Windows.Forms.GroupBox gbMask;
        public System.Windows.Forms.TextBox Mask1;
        public System.Windows.Forms.TextBox Mask2;
        public System.Windows.Forms.TextBox Mask3;
        public System.Windows.Forms.TextBox Mask4;
        public System.Windows.Forms.GroupBox gbGateway;
        public System.Windows.Forms.TextBox GW1;
        public System.Windows.Forms.TextBox GW2;
        public System.Windows.Forms.TextBox GW3;
        public System.Windows.Forms.TextBox GW4;
        public System.Windows.Forms.CheckBox chkWCAdvancedS;
        public System.Windows.Forms.Label label139;
        public System.Windows.Forms.TextBox txtWCTCPIPPort;
        public System.Windows.Forms.Label label145;
        public System.Windows.Forms.TextBox txtWCWiFiCh;
        public System.Windows.Forms.CheckBox chkWCMACAddr;
        public System.Windows.Forms.Button btnWCResetDefault;
        public System.Windows.Forms.Button btnWCSave;
        public System.Windows.Forms.Button btnWCCancel;
        public System.Windows.Forms.Button btnWCRestart;
        public System.Windows.Forms.Label lblstaticMsg;
        public System.Windows.Forms.GroupBox gbSmokeWiFi;
        private System.Windows.Forms.Label labelSmokeWiFiMode;
        public System.Windows.Forms.ComboBox cbSmokeWiFiMode;
        private System.Windows.Forms.Label labelSmokeSSID;
        public System.Windows.Forms.ComboBox cbSmokeSSID;
        public System.Windows.Forms.GroupBox gbSmokeTCP;
        public System.Windows.Forms.Label label170;
        public System.Windows.Forms.ComboBox cbSmokeSecureType;
        public System.Windows.Forms.Label label169;
        public System.Windows.Forms.TextBox txtSmokePassword;
        public System.Windows.Forms.GroupBox gbSmokeIP;
        public System.Windows.Forms.TextBox SmokeIP1;
        public System.Windows.Forms.TextBox SmokeIP2;
        public System.Windows.Forms.TextBox SmokeIP3;
        public System.Windows.Forms.TextBox SmokeIP4;
        public System.Windows.Forms.GroupBox gbSmokeMask;
        public System.Windows.Forms.TextBox SmokeMask1;
        public System.Windows.Forms.TextBox SmokeMask2;
        public System.Windows.Forms.TextBox SmokeMask3;
        public System.Windows.Forms.TextBox SmokeMask4;
        public System.Windows.Forms.GroupBox gbSmokeGateway;
        public System.Windows.Forms.TextBox SmokeGW1;
        public System.Windows.Forms.TextBox SmokeGW2;
        public System.Windows.Forms.TextBox SmokeGW3;
        public System.Windows.Forms.TextBox SmokeGW4;
        public System.Windows.Forms.CheckBox chkSmokeAdvancedS;
        public System.Windows.Forms.Label label175;
        public System.Windows.Forms.TextBox txtSmokeTCPIPPort;
        public System.Windows.Forms.Label label174;
        public System.Windows.Forms.TextBox txtSmokeWiFiCh;
        public System.Windows.Forms.CheckBox chkSmokeMACAddr;
        public System.Windows.Forms.Button btnSmokeWiFiDefault;
        public System.Windows.Forms.Button btnSmokeWiFiSave;
        public System.Windows.Forms.Button btnSmokeWiFiReload;
        public System.Windows.Forms.Button btnSmokeWiFiRestart;
        public System.Windows.Forms.Panel panAbtMain;
        public System.Windows.Forms.Label lAbtTitle;
        public System.Windows.Forms.Label lAbtModel;
        public System.Windows.Forms.Label lAbtVersion;
        public System.Windows.Forms.Label lAbtBuildDate;
        public System.Windows.Forms.Label lAbtCrc;
        public System.Windows.Forms.Label lAbtCopyright;
        public System.Windows.Forms.LinkLabel lnkAbtWebsite;
        public System.Windows.Forms.GroupBox groupBox5;
        public System.Windows.Forms.ListView lvAbtDevices;
        public System.Windows.Forms.Button btnAbtAddLic;
        private System.Windows.Forms.ColumnHeader columnHeader1;
        private System.Windows.Forms.ColumnHeader columnHeader2;
        private System.Windows.Forms.ColumnHeader columnHeader3;
        private System.Windows.Forms.ColumnHeader columnHeader4;
        private System.Windows.Forms.ColumnHeader columnHeader5;
        private System.Windows.Forms.ColumnHeader columnHeader6;
        private System.Windows.Forms.ColumnHeader columnHeader7;
        private System.Windows.Forms.ColumnHeader columnHeader8;
        private System.Windows.Forms.ColumnHeader columnHeader9;
        private System.Windows.Forms.ColumnHeader columnHeader10;
        private System.Windows.Forms.ColumnHeader columnHeader11;
        private System.Windows.Forms.ColumnHeader columnHeader12;
        private System.Windows.Forms.ColumnHeader columnHeader13;
        private System.Windows.Forms.ColumnHeader columnHeader14;
        private System.Windows.Forms.ColumnHeader columnHeader15;
        private System.Windows.Forms.ColumnHeader columnHeader16;
        private System.Windows.Forms.ColumnHeader columnHeader17;
        private System.Windows.Forms.ColumnHeader columnHeader18;
        private System.Windows.Forms.ColumnHeader columnHeader19;
        private System.Windows.Forms.ColumnHeader columnHeader20;
        private System.Windows.Forms.ColumnHeader columnHeader21;
        private System.Windows.Forms.ToolStripStatusLabel tsslStatus;
        public System.Windows.Forms.OpenFileDialog OpenFileDialog1;
        public System.Windows.Forms.OpenFileDialog OpenFileDialog2;
        private System.Windows.Forms.SaveFileDialog SaveFileDialog1;
        public System.Windows.Forms.Timer tmrConRefresh;
        public System.Windows.Forms.ContextMenuStrip menuVehicles;
        private System.Windows.Forms.ContextMenuStrip menuLicense;
        public System.Windows.Forms.ToolStripMenuItem mnuVehiclesAddNewMake;
        public System.Windows.Forms.ToolStripMenuItem mnuVehiclesAddNewModel;
        public System.Windows.Forms.ToolStripMenuItem mnuVehiclesAddNewSeries;
        public System.Windows.Forms.ToolStripMenuItem mnuVehiclesEdit;
        public System.Windows.Forms.ToolStripMenuItem mnuVehiclesDelete;
        public System.Windows.Forms.ToolStripMenuItem mnuVehiclesProperties;
        public System.Windows.Forms.ToolStripMenuItem menuLicenseAdd;
    }
}
