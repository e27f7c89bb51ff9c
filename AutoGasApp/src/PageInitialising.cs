/*
 * Drives the device information page. It borrows a status label and two list views from the main
 * form and, once onPageInit has run, refreshes them every two seconds from one or two connected
 * meters. Each refresh builds title/value rows (model, serial number, version, device clock,
 * calibration date, CRC16 of the version, then one row per error), and PopulateListView writes
 * them in place. The isGasAnalyser setting decides which device is primary: lvGasInfo shows the
 * primary meter, and lvSmokeInfo shows the secondary one when both are connected. onPageClose
 * stops the timer.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Authentication;
using System.Windows.Forms;
using GasLibVb;

namespace AutoGasApp
{
    /// <summary>
    /// One row of a list view: title goes to the first column and value to the second. The default
    /// constructor leaves both as empty strings.
    /// </summary>
    class InfoField
    {
        public string title;
        public string value;

        public InfoField()
        {
            title = "";
            value = "";
        }

        public InfoField(string title, string value)
        {
            this.title = title;
            this.value = value;
        }
    }

    public class PageInitialising : MainPage
    {
        private TabPage tabPage;
        private frmMainNew mainForm;
        private string title;
        private CGlobal globalMod;

        private Label lblInitStatus = null;
        private ListView lvGasInfo = null;
        private ListView lvSmokeInfo = null;
        private Timer tmrRefresh = null;

        /// <summary>
        /// With a null main, the borrowed controls stay null and RefreshPage and onPageResize
        /// return early; onPageInit needs a non-null main.
        /// </summary>
        public PageInitialising(string title, frmMainNew main, TabPage tabPage)
        {
            this.title = title;
            this.tabPage = tabPage;
            this.mainForm = main;

            if (main != null)
            {
                this.lblInitStatus = main.lblInitStatus;
                this.lvGasInfo = main.lvInitGasInfo;
                this.lvSmokeInfo = main.lvInitSmokeInfo;
            }
        }

        public string Title
        {
            get { return title; }
            set { title = value; }
        }

        public TabPage Page
        {
            get { return tabPage; }
            set { tabPage = value; }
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
        /// Must run before the timer's first tick, because RefreshPage reads the globalMod set
        /// here. It also clears HaltBackgroundProcess on the second meter when one exists.
        /// </summary>
        public virtual void onPageInit()
        {
            this.mainForm.UISetupSideBar(false, false, false, false, false, false, false, false, false);
            this.globalMod = mainForm.getGlobalModule();

            // Casting to object makes this a plain reference check that ignores any == overload on
            // the meter type.
            if ((object)globalMod.gGasMeter2 != null)
            {
                mainForm.getGlobalModule().gGasMeter2.HaltBackgroundProcess = false;
            }

            // A Windows Forms timer raises Tick on the UI thread, so RefreshPage can update
            // controls directly; the first tick comes about 2000 ms after Start.
            this.tmrRefresh = new Timer();
            this.tmrRefresh.Enabled = false;
            this.tmrRefresh.Tick += tmrRefresh_Tick;
            this.tmrRefresh.Interval = 2000;
            this.tmrRefresh.Enabled = true;
            this.tmrRefresh.Start();
        }

        private void tmrRefresh_Tick(object sender, EventArgs e)
        {
            // The timer is disabled during the refresh so slow device reads cannot stack up
            // further ticks. It is re-enabled only if onPageClose has not cleared the field.
            this.tmrRefresh.Enabled = false;

            RefreshPage();

            if (this.tmrRefresh != null)
                this.tmrRefresh.Enabled = true;
        }

        /// <summary>
        /// Returns without touching the UI until the first meter is available, and in two-device
        /// mode the second one as well, so the lists keep their last contents meanwhile.
        /// </summary>
        private void RefreshPage()
        {
            CGasMeter meter1, meter2;
            var data1 = new List<InfoField>();
            var data2 = new List<InfoField>();

            if (mainForm == null)
                return;

            meter1 = mainForm.getMeter();

            if ((object)meter1 == null)
                return;

            meter2 = mainForm.getMeter2();

            if (globalMod.connectBothDevices && (object)meter2 == null)
                return;

            string[] errArray;

            if (mainForm.getSettings().isGasAnalyser)
            {
                mainForm.lblPrimary.Text = "Gas Analyser";
                mainForm.pictureBox11.BackgroundImage = Properties.Resources.UK_Gas_Analyser2;

                data1.Add(new InfoField("Model", meter1.ReqInfoModelName()));
                data1.Add(new InfoField("Serial No", meter1.ReqInfoSerialNo()));
                data1.Add(new InfoField("Version", meter1.ReqInfoVersionNo()));

                // Year 1 is the DateTime default, so an unset device clock shows as a blank value.
                if (meter1.DeviceDateTime.Year == 1)
                    data1.Add(new InfoField("Date/Time", ""));
                else
                    data1.Add(new InfoField("Date/Time", meter1.DeviceDateTime.ToString()));

                data1.Add(new InfoField("Calibration", meter1.CalibCertGas.calDate.ToLongDateString()));
                // The checksum is taken over the version string and shown as four upper-case hex
                // digits; a short of -1 prints as FFFF.
                short crc = AutoGasLib.Config.CalcCrc16(meter1.ReqInfoVersionNo());
                data1.Add(new InfoField("CRC16", crc.ToString("X4")));

                // There is one row per error, each titled "Error:", so the row count follows the
                // error list and PopulateListView rebuilds when it changes.
                errArray = meter1.GasErrors.ToArray();

                for (int c=0; c < errArray.Length; c++)
                    data1.Add(new InfoField("Error:", errArray[c]));

                PopulateListView(lvGasInfo, data1);

                // The secondary smoke meter fills lvSmokeInfo; otherwise its label, picture and
                // list are hidden.
                if (globalMod.connectBothDevices)
                {
                    mainForm.lblSecondary.Visible = true;
                    mainForm.pictureBox12.Visible = true;
                    lvSmokeInfo.Visible = true;

                    mainForm.lblSecondary.Text = "Opacity Meter";
                    mainForm.pictureBox12.BackgroundImage = Properties.Resources.Smoke_meter;

                    data2.Add(new InfoField("Model", meter2.ReqInfoModelName()));
                    data2.Add(new InfoField("Serial No", meter2.ReqInfoSerialNo()));
                    data2.Add(new InfoField("Version", meter2.ReqInfoVersionNo()));

                    if (meter2.DeviceDateTime.Year == 1)
                        data2.Add(new InfoField("Date/Time", ""));
                    else
                        data2.Add(new InfoField("Date/Time", meter2.DeviceDateTime.ToString()));

                    data2.Add(new InfoField("Calibration", meter2.CalibCertSmoke.calDate.ToLongDateString()));
                    data2.Add(new InfoField("Connection", "Connected"));

                    short crc_2 = AutoGasLib.Config.CalcSmokeCrc16(meter2.ReqInfoVersionNo());
                    data2.Add(new InfoField("CRC16", crc_2.ToString("X4")));

                    errArray = meter2.SmokeData.status.ToArray();

                    for (int c = 0; c < errArray.Length; c++)
                        data2.Add(new InfoField("Error:", errArray[c]));

                    PopulateListView(lvSmokeInfo, data2);
                }
                else
                {
                    mainForm.lblSecondary.Visible = false;
                    mainForm.pictureBox12.Visible = false;
                    lvSmokeInfo.Visible = false;
                }
            }
            else
            {
                // Smoke device connected is in PRIMARY interface

                mainForm.lblPrimary.Text = "Opacity Meter";
                // Here the roles swap. Smoke data from the primary meter is built in data2 but
                // shown in lvGasInfo, and the gas meter's rows in data1 go to lvSmokeInfo.
                mainForm.pictureBox11.BackgroundImage = Properties.Resources.Smoke_meter;

                data2.Add(new InfoField("Model", meter1.ReqInfoModelName()));
                data2.Add(new InfoField("Serial No", meter1.ReqInfoSerialNo()));
                data2.Add(new InfoField("Version", meter1.ReqInfoVersionNo()));
                if (meter1.DeviceDateTime.Year == 1)
                    data2.Add(new InfoField("Date/Time", ""));
                else
                    data2.Add(new InfoField("Date/Time", meter1.DeviceDateTime.ToString()));
                // Smoke rows carry an extra Connection row, so a smoke list has seven fixed rows
                // against six for a gas list.
                data2.Add(new InfoField("Calibration", meter1.CalibCertSmoke.calDate.ToLongDateString()));
                data2.Add(new InfoField("Connection", "Connected"));

                // Smoke devices use CalcSmokeCrc16 rather than CalcCrc16 over the same version
                // string.
                short crc = AutoGasLib.Config.CalcSmokeCrc16(meter1.ReqInfoVersionNo());
                data2.Add(new InfoField("CRC16", crc.ToString("X4")));

                errArray = meter1.SmokeData.status.ToArray();

                for (int c = 0; c < errArray.Length; c++)
                    data2.Add(new InfoField("Error:", errArray[c]));

                PopulateListView(lvGasInfo, data2);

                if (globalMod.connectBothDevices)
                {
                    mainForm.lblSecondary.Visible = true;
                    mainForm.pictureBox12.Visible = true;
                    lvSmokeInfo.Visible = true;

                    mainForm.lblSecondary.Text = "Gas Analyser";
                    mainForm.pictureBox12.BackgroundImage = Properties.Resources.UK_Gas_Analyser2;

                    data1.Add(new InfoField("Model", meter2.ReqInfoModelName()));
                    data1.Add(new InfoField("Serial No", meter2.ReqInfoSerialNo()));
                    data1.Add(new InfoField("Version", meter2.ReqInfoVersionNo()));

                    if (meter2.DeviceDateTime.Year == 1)
                        data1.Add(new InfoField("Date/Time", ""));
                    else
                        data1.Add(new InfoField("Date/Time", meter2.DeviceDateTime.ToString()));

                    data1.Add(new InfoField("Calibration", meter2.CalibCertGas.calDate.ToLongDateString()));
                    short crc_2 = AutoGasLib.Config.CalcCrc16(meter2.ReqInfoVersionNo());
                    data1.Add(new InfoField("CRC16", crc_2.ToString("X4")));

                    errArray = meter2.GasErrors.ToArray();

                    for (int c = 0; c < errArray.Length; c++)
                        data1.Add(new InfoField("Error:", errArray[c]));

                    PopulateListView(lvSmokeInfo, data1);
                }
                else
                {
                    mainForm.lblSecondary.Visible = false;
                    mainForm.pictureBox12.Visible = false;
                    lvSmokeInfo.Visible = false;
                }
            }
        }

        /// <summary>
        /// Updates the list in place when the row count is unchanged, so the two-second refresh
        /// only rewrites text instead of recreating items; when the count differs it clears and
        /// rebuilds. Example: six gas rows plus a new error gives seven, so the list is cleared and
        /// all seven items are added fresh.
        /// </summary>
        private void PopulateListView(ListView lv, List<InfoField> data)
        {
            if (lv.Items.Count != data.Count)
            {
                lv.Items.Clear();
            }

            for (int i = 0; i < data.Count; i++)
            {
                InfoField info = data[i];

                // Null entries are skipped and produce no row.
                if (info != null)
                {
                    ListViewItem item;

                    // Reuses the existing item at this index, or makes a new one that is appended
                    // below.
                    if (i < lv.Items.Count)
                        item = lv.Items[i];
                    else
                        item = new ListViewItem();

                    item.Text = info.title;

                    // A new item holds only its own text as sub-item 0, so the value column is
                    // added before SubItems[1] is written.
                    if(item.SubItems.Count < 2)
                        item.SubItems.Add("");

                    item.SubItems[1].Text = info.value;

                    if (i >= lv.Items.Count)
                        lv.Items.Add(item);
                }
            }
        }

        public virtual void onPageShow()
        {
        }

        /// <summary>
        /// Stops and drops the timer so no refresh runs after the page closes. forceClose is not
        /// consulted, and closing is always allowed.
        /// </summary>
        public virtual bool onPageClose(bool forceClose)
        {
            if (this.tmrRefresh != null)
            {
                this.tmrRefresh.Enabled = false;
                this.tmrRefresh.Stop();
                this.tmrRefresh = null;
            }

            return true;
        }

        /// <summary>
        /// Centres the initialising panel in the tab page. For example, a 400x300 panel in an
        /// 800x600 tab gets Left 800/2-400/2 = 200 and Top 600/2-300/2 = 150.
        /// </summary>
        public virtual void onPageResize()
        {
            Panel pan;

            if (mainForm == null)
                return;

            pan = mainForm.panInitializing;

            pan.Left = tabPage.Width / 2 - pan.Width / 2;
            pan.Top = tabPage.Height / 2 - pan.Height / 2;
        }

        /// <summary>
        /// This page offers no navigation or toolbar actions, so these hooks are left empty.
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
    }
}
