/*
 * Runs the connection tab, where the user picks a gas analyser, a smoke meter or a combined setup,
 * chooses serial, WiFi or a mixed link, and then opens a device session on a background thread.
 * The constructor wires the main form's controls to the handlers here. onPageInit loads
 * GasSettings into those controls, and the button and radio handlers keep the layout, the diagram
 * and the shown values in step, mostly through fillSettings. The selected device is held only as
 * the back colour of the three device buttons (LightGreen marks it), and an open session is
 * recognised by btnConConnect showing "Disconnect", so every handler must keep both consistent.
 * btnConConnect_Click copies the controls into settings, checks them, saves them, joins the WiFi
 * network if needed and starts LoginThreadProcess. It also starts the 100 ms tmrRefresh, whose
 * tick reads the isConnected and isConnecting flags set by that thread to either leave for the
 * home view or reset the page.
 */
using System;
using System.Collections.Generic;
using System.IO.Ports;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using Microsoft.VisualBasic;

using AutoGasLib;
using SimpleWifi;

namespace AutoGasApp
{
    /// <summary>
    /// Page object shown in one tab of frmMainNew; it holds no controls of its own and works
    /// entirely on the main form's controls, GasSettings and the global module.
    /// </summary>
    public class PageConnection : MainPage
    {
        private TabPage tabPage;
        private frmMainNew mainForm;
        private string title;

        /// <summary>
        /// Device type taken from the highlighted button in btnConConnect_Click; it picks the TCP
        /// port there and the WiFi password there and in Reconnect, and combo counts as the gas
        /// analyser.
        /// </summary>
        private MeterType testDevice;
        private bool enableExit;  // if set to true we allow program to close
        /// <summary>
        /// Worker that runs LoginThreadProcess; CancelLogin closes the ports and aborts it only
        /// once it has been created.
        /// </summary>
        private Thread loginThread;
        private Thread smokeLoginThread;
        /// <summary>
        /// Set by CancelLogin and cleared before each new attempt; LoginThreadProcess passes its
        /// value at the moment of the call to EstablishConnection.
        /// </summary>
        private bool isCancelled;

        private bool directConnection;
        /// <summary>
        /// isConnecting and isConnected are written on both the UI thread and the worker, and
        /// tmrRefresh_Tick reads the pair to tell success, failure and still-running apart.
        /// </summary>
        private bool isConnecting;
        private bool isConnected;
        private CGlobal globalMod;
        private GasSettings settings;
        /// <summary>
        /// When true, tmrRefresh_Tick checks the connected device's licence before leaving the
        /// page.
        /// </summary>
        private bool isCheckLicense;

        /// <summary>
        /// Poll timer for a connection attempt; it is separate from the main form's tmrConRefresh,
        /// which onPageInit and btnConConnect_Click enable and CancelLogin disables.
        /// </summary>
        private System.Windows.Forms.Timer tmrRefresh;
        /// <summary>
        /// Static Wifi instance replaced by wifi_load and by the disconnect path; the connect
        /// checks and Reconnect make their own local instances instead.
        /// </summary>
        private static Wifi wifi;


        /// <summary>
        /// Stores the title, tab and main form, takes the global module and settings from the main
        /// form, creates the poll timer stopped, and subscribes the handlers below to the main
        /// form's controls. Handlers are only added here, so building a second instance against the
        /// same form would run each of them twice.
        /// </summary>
        public PageConnection(string title, frmMainNew main, TabPage tabPage)
        {
            // Save parameters
            this.title = title;
            this.tabPage = tabPage;
            mainForm = main;

            // Initialize objects
            globalMod = main.getGlobalModule();
            settings = main.getSettings();

            // 100 ms between polls; the timer stays stopped until btnConConnect_Click or Reconnect
            // starts it.
            tmrRefresh = new System.Windows.Forms.Timer();
            tmrRefresh.Interval = 100;
            tmrRefresh.Stop();
            tmrRefresh.Tick += tmrRefresh_Tick;

            // Attach Connections
            main.btnConGas.Click += btnConGas_Click;
            main.btnConSmoke.Click += btnConSmoke_Click;
            main.btnConCombo.Click += btnConCombo_Click;
            main.rbConRS232.CheckedChanged += rbRS232_CheckedChanged;
            main.rbConWiFi.CheckedChanged += rbWiFi_CheckedChanged;
            main.rbConBoth.CheckedChanged += rbBoth_CheckChanged;
            main.cbConDevice.SelectedIndexChanged += cbConDevice_SelectedIndexChanged;
            main.cbConWiFiMode.SelectedIndexChanged += cbConWiFiMode_SelectedIndexChanged;
            main.cbConNetName.Click += cbConNetName_Click;
            // Each octet box of both address groups is checked on TextChanged and has its text
            // selected on Leave.
            main.IPAddr1.TextChanged += IPAddr1_TextChanged;
            main.IPAddr2.TextChanged += IPAddr2_TextChanged;
            main.IPAddr3.TextChanged += IPAddr3_TextChanged;
            main.IPAddr4.TextChanged += IPAddr4_TextChanged;
            main.IPAddr1.Leave += IPAddr1_Leave;
            main.IPAddr2.Leave += IPAddr2_Leave;
            main.IPAddr3.Leave += IPAddr3_Leave;
            main.IPAddr4.Leave += IPAddr4_Leave;
            main.IPAddr2_1.TextChanged += IPAddr2_1_TextChanged;
            main.IPAddr2_2.TextChanged += IPAddr2_2_TextChanged;
            main.IPAddr2_3.TextChanged += IPAddr2_3_TextChanged;
            main.IPAddr2_4.TextChanged += IPAddr2_4_TextChanged;
            main.IPAddr2_1.Leave += IPAddr2_1_Leave;
            main.IPAddr2_2.Leave += IPAddr2_2_Leave;
            main.IPAddr2_3.Leave += IPAddr2_3_Leave;
            main.IPAddr2_4.Leave += IPAddr2_4_Leave;
            // Connect doubles as Cancel and Disconnect; Offline leaves the page without a device.
            main.btnConConnect.Click += btnConConnect_Click;
            main.btnConOffline.Click += btnConOffline_Click;
        }

        /// <summary>
        /// Leaves the page without a device. It marks the module offline, stops any attempt in
        /// progress through CancelLogin, and then ExitForm stops the poll timer and shows the home
        /// view.
        /// </summary>
        private void btnConOffline_Click(object sender, EventArgs e)
        {
            globalMod.gIsOffline = true;
            enableExit = true;
            CancelLogin();
            ExitForm();
        }

        #region Interface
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
        #endregion

        #region "Interface Implementation"
        public virtual string getTitle()
        {
            return title;
        }

        public virtual TabPage getTabPage()
        {
            return tabPage;
        }

        /// <summary>
        /// Reloads the stored settings and rebuilds the page from them: button colours and labels,
        /// address boxes, both COM lists, baud and WiFi-mode choices, the link radio, the diagram
        /// and the status. The button colours set here are what later handlers and
        /// btnConConnect_Click read as the selected device, so they are set before the COM and baud
        /// selections that depend on them.
        /// </summary>
        public virtual void onPageInit()
        {

            int idxGas;
            int idxSmoke;

            if (mainForm != null)
            {
                mainForm.UISetupSideBar(false, false, false, false, false, false, false, false, false);
            }

            GasSettings settings = mainForm.getSettings();

            // A fresh page never starts in the middle of an attempt as far as the poll timer is
            // concerned.
            isConnecting = false;

            settings.LoadSettings();
            // label143 and cbConDevice are moved to fixed coordinates; they stay visible only in
            // combo mode.
            mainForm.label143.Location = new System.Drawing.Point(26, 110);
            mainForm.cbConDevice.Location = new System.Drawing.Point(150, 106);
            // Single-device mode: the highlighted button follows isGasAnalyser, the single address
            // group is loaded from ipaddr for the gas analyser or from ipaddrsmoke for the smoke
            // meter, and the second device's controls are hidden.
            if (mainForm.getSettings().isCombo == false)
            {
                mainForm.btnConGas.BackColor = (mainForm.getSettings().isGasAnalyser == true ? System.Drawing.Color.LightGreen : System.Drawing.Color.White);
                mainForm.btnConSmoke.BackColor = (mainForm.getSettings().isGasAnalyser == false ? System.Drawing.Color.LightGreen : System.Drawing.Color.White);
                mainForm.btnConCombo.BackColor = System.Drawing.Color.White;
                mainForm.label120.Text = (mainForm.getSettings().isGasAnalyser == true ? "IP Address of Gas Analyser:" : "IP Address of Smoke Meter:");
                mainForm.label8.Text = "Com Port:";
                mainForm.label143.Visible = false;
                mainForm.cbConDevice.Visible = false;


                if (mainForm.getSettings().isGasAnalyser == true)
                {
                    mainForm.IPAddr1.Text = settings.ipaddr.Split('.')[0];
                    mainForm.IPAddr2.Text = settings.ipaddr.Split('.')[1];
                    mainForm.IPAddr3.Text = settings.ipaddr.Split('.')[2];
                    mainForm.IPAddr4.Text = settings.ipaddr.Split('.')[3];
                }
                else
                {
                    mainForm.IPAddr1.Text = settings.ipaddrsmoke.Split('.')[0];
                    mainForm.IPAddr2.Text = settings.ipaddrsmoke.Split('.')[1];
                    mainForm.IPAddr3.Text = settings.ipaddrsmoke.Split('.')[2];
                    mainForm.IPAddr4.Text = settings.ipaddrsmoke.Split('.')[3];
                }
                mainForm.label121.Visible = false;
                mainForm.gbIPAddr2.Visible = false;
                mainForm.label34.Visible = false;
                mainForm.cbConRS232_2.Visible = false;
                mainForm.rbConBoth.Visible = false;
            }
            else
            {
                // Combo mode shows the second COM selector, the second address group, the Both
                // radio and the device selector; only the first address group is loaded here, from
                // ipaddr.
                mainForm.btnConCombo.BackColor = System.Drawing.Color.LightGreen;
                mainForm.btnConGas.BackColor = System.Drawing.Color.White;
                mainForm.btnConSmoke.BackColor = System.Drawing.Color.White;
                mainForm.label121.Visible = true;
                mainForm.gbIPAddr2.Visible = true;
                mainForm.label34.Visible = true;
                mainForm.cbConRS232_2.Visible = true;
                mainForm.rbConBoth.Visible = true;
                mainForm.label143.Visible = true;
                mainForm.cbConDevice.Visible = true;
                mainForm.label20.Text = "IP Address of Gas Analyser:";

                mainForm.IPAddr1.Text = settings.ipaddr.Split('.')[0];
                mainForm.IPAddr2.Text = settings.ipaddr.Split('.')[1];
                mainForm.IPAddr3.Text = settings.ipaddr.Split('.')[2];
                mainForm.IPAddr4.Text = settings.ipaddr.Split('.')[3];

            }

            // Both COM lists are rebuilt with the same items in the same order, so an index in one
            // refers to the same port in the other.
            mainForm.cbConRS232.Items.Clear();
            mainForm.cbConRS232_2.Items.Clear();

            // Ports that exist now come first, sorted and upper-cased, and then COM1 to COM32 are
            // appended unless already listed. E.g. {"COM3","COM1"} gives COM1, COM3, COM2, COM4 …
            // COM32, which is 32 items.
            string[] ports = System.IO.Ports.SerialPort.GetPortNames();
            int i = 0;
            int numIndex = 0;
            if (ports != null)
            {
                System.Array.Sort(ports);
                for (i = 0; i < (ports.Length); i++)
                {
                    ports[i] = ports[i].ToUpper();
                    mainForm.cbConRS232.Items.Add(ports[i]);
                    mainForm.cbConRS232_2.Items.Add(ports[i]);
                    numIndex += 1;
                }
            }
            // Names are compared with the upper-cased list, so a port reported as "com5" is not
            // added a second time.
            for (i = 1; i <= 32; i++)
            {
                string portvalue = "COM" + i.ToString();
                // Check existence
                bool foundex = false;
                if (ports != null)
                {
                    
                    for (int j = 0; j < (ports.Length); j++)
                    {
                        if (portvalue == ports[j])
                        {
                            foundex = true;
                            break;
                        }
                    }
                }

                if (foundex == false)
                {

                    mainForm.cbConRS232.Items.Add(portvalue);
                    mainForm.cbConRS232_2.Items.Add(portvalue);
                    numIndex += 1;
                }
            }

            // idxGas and idxSmoke end on the last item equal to rs232Port and rs232Port2; a stored
            // port that is not in the list leaves the index at 0, which selects the first entry.
            idxGas = 0;
            idxSmoke = 0;

            for (i = 0; i < mainForm.cbConRS232.Items.Count; i++)
            {
                string items = (string)(mainForm.cbConRS232.Items[i]);
                if (items == settings.rs232Port)
                {
                    idxGas = i;
                }

                if (items == settings.rs232Port2)
                {
                    idxSmoke = i;
                }
            }

            // The COM and baud choices follow the highlighted button: baud index 2 for the gas
            // analyser and 1 for the smoke meter, which btnConConnect_Click turns into 115200 and
            // 19200.
            mainForm.cbConDevice.SelectedIndex = 0;
            if (mainForm.btnConGas.BackColor == System.Drawing.Color.LightGreen)
            {
                mainForm.cbConRS232.SelectedIndex = idxGas;
                mainForm.cbConRS232Baud.SelectedIndex = 2;
            }
            else if (mainForm.btnConSmoke.BackColor == System.Drawing.Color.LightGreen)
            {
                mainForm.cbConRS232.SelectedIndex = idxSmoke;
                mainForm.cbConRS232Baud.SelectedIndex = 1;
            }
            else if (mainForm.btnConCombo.BackColor == System.Drawing.Color.LightGreen)
            {
                mainForm.cbConRS232.SelectedIndex = idxGas;
                mainForm.cbConRS232Baud.SelectedIndex = 2;
                mainForm.cbConRS232_2.SelectedIndex = idxSmoke;
                mainForm.cbConRS232Baud2.SelectedIndex = 1;
            }

            // Mode index 0 stands for WPA2 and index 1 for every other stored mode; all handlers
            // here read the index with that meaning.
            mainForm.cbConWiFiMode.SelectedIndex = (settings.wifimode == WiFiModes.wifiWPA2 ? 0 : 1);

            // If Both is already checked, it is unchecked and checked again, because assigning
            // true to a checked radio raises no CheckedChanged; the toggle makes
            // rbBoth_CheckChanged rebuild the layout.
            if (mainForm.rbConBoth.Checked)
            {
                mainForm.rbConBoth.Checked = false;
                mainForm.rbConBoth.Checked = true;

                // A stored connectionType of chWiFi means the gas side was on WiFi, which
                // cbConDevice shows as index 1; changing the index also runs fillSettings through
                // its handler.
                if (settings.connectionType == Channels.chWiFi)
                {
                    mainForm.cbConDevice.SelectedIndex = 1;

                }
                else
                {
                    mainForm.cbConDevice.SelectedIndex = 0;
                }

                System.Console.WriteLine(mainForm.cbConDevice.Text);
            }
            else if (settings.connectionType == Channels.chWiFi)
            {
                // Checking a radio runs its CheckedChanged handler, which sets enablement and
                // redraws the diagram.
                mainForm.rbConWiFi.Checked = true;
            }
            else
            {
                mainForm.rbConRS232.Checked = true;
            }

            // The diagram is drawn from stored settings: combo uses the straight arrow, the gas
            // analyser the plain arrow with the gas-side icon, and the smoke meter the flipped
            // arrow with the smoke-side icon. WPA2 shows WiFi_icon1 and the other mode
            // WiFi_Router, while serial links show a cable image facing the device.
            if (settings.connectionType == Channels.chWiFi)
            {
                if (settings.isCombo == true)
                {
                    mainForm.pbConArrows.BackgroundImage = Properties.Resources.Arrow_Straight;
                    mainForm.pbConGasSide.Visible = true;
                    mainForm.pbConSmokeSide.Visible = false;
                    if (settings.wifimode == WiFiModes.wifiWPA2)
                    {
                        mainForm.pbConGasSide.BackgroundImage = Properties.Resources.WiFi_icon1;
                    }
                    else
                    {
                        mainForm.pbConGasSide.BackgroundImage = Properties.Resources.WiFi_Router;

                    }
                }
                else if (settings.isGasAnalyser == true)
                {
                    mainForm.pbConArrows.BackgroundImage = Properties.Resources.Arrow;
                    mainForm.pbConGasSide.Visible = true;
                    mainForm.pbConSmokeSide.Visible = false;
                    if (settings.wifimode == WiFiModes.wifiWPA2)
                    {
                        mainForm.pbConGasSide.BackgroundImage = Properties.Resources.WiFi_icon1;
                    }
                    else
                    {
                        mainForm.pbConGasSide.BackgroundImage = Properties.Resources.WiFi_Router;
                    }
                }
                else
                {
                    mainForm.pbConGasSide.Visible = false;
                    mainForm.pbConSmokeSide.Visible = true;
                    mainForm.pbConArrows.BackgroundImage = Properties.Resources.Arrow_Flip;
                    if (settings.wifimode == WiFiModes.wifiWPA2)
                    {
                        mainForm.pbConSmokeSide.BackgroundImage = Properties.Resources.WiFi_icon1;
                    }
                    else
                    {
                        mainForm.pbConSmokeSide.BackgroundImage = Properties.Resources.WiFi_Router;
                    }
                }
            }
            else
            {
                if (settings.isGasAnalyser == true)
                {
                    mainForm.pbConArrows.BackgroundImage = Properties.Resources.RS232_cable;
                }
                else
                {
                    mainForm.pbConArrows.BackgroundImage = Properties.Resources.RS232_cable_Flip;
                }
            }

            // The progress bar uses a 0 to 10 block range until an attempt switches it to Marquee.
            mainForm.pbConStatus.Style = ProgressBarStyle.Blocks;
            mainForm.pbConStatus.Value = 0;
            mainForm.pbConStatus.Minimum = 0;
            mainForm.pbConStatus.Maximum = 10;

            // An existing gCommPort object gives "Not connected" and none gives "Idle".
            if ((object)mainForm.getGlobalModule().gCommPort != null)
            {
                DisplayStatusMsg("Not connected");
            }
            else
            {
                DisplayStatusMsg("Idle");
            }

            mainForm.btnConGas.Enabled = true;
            mainForm.btnConSmoke.Enabled = true;
            // Only the gas and smoke buttons are enabled here; the combo button keeps whatever
            // state it had.
            mainForm.tmrConRefresh.Enabled = true;
        }

        /// <summary>
        /// Adjusts visibility each time the page is shown, then sets the status and the
        /// Connect/Disconnect caption from IsDeviceConnected, so the caption that other handlers
        /// test for "Disconnect" matches the actual link.
        /// </summary>
        public virtual void onPageShow()
        {
            if (mainForm != null)
            {
                if (mainForm.rbConBoth.Checked == false)
                {
                    mainForm.label143.Visible = false;
                    mainForm.cbConDevice.Visible = false;
                }

                // Combo over WiFi is locked to mode index 1, as rbWiFi_CheckedChanged also does;
                // setting the index runs the mode handler only if the index actually changes.
                if (settings.isCombo == false || mainForm.rbConWiFi.Checked == false)
                {
                    mainForm.label121.Visible = false;
                    mainForm.gbIPAddr2.Visible = false;
                }
                else
                {
                    mainForm.cbConWiFiMode.SelectedIndex = 1;
                    mainForm.cbConWiFiMode.Enabled = false;
                }


                CGlobal globalMod = mainForm.getGlobalModule();
                if (globalMod != null)
                {
                    if (globalMod.IsDeviceConnected())
                    {
                        DisplayStatusMsg("Connected");
                        mainForm.btnConOffline.Visible = false;
                        mainForm.btnConConnect.Text = "Disconnect";
                    }
                    else
                    {
                        DisplayStatusMsg("Idle");
                        mainForm.btnConOffline.Visible = true;
                        mainForm.btnConConnect.Text = "Connect";
                    }
                }
            }
        }

        /// <summary>
        /// Stops the poll timer and allows closing whatever forceClose says; loginThread is left as
        /// it is.
        /// </summary>
        public virtual bool onPageClose(bool forceClose)
        {
            if (tmrRefresh != null)
            {
                tmrRefresh.Stop();
            }
            return true;
        }

        /// <summary>
        /// Centres panConMain in the tab using integer halves, e.g. a 900-pixel page and a
        /// 400-pixel panel give Left = 450 - 200 = 250.
        /// </summary>
        public virtual void onPageResize()
        {
            if (mainForm == null) return;

            var myPanel = mainForm.panConMain;
            myPanel.Left = Page.Width / 2 - myPanel.Width / 2;
            myPanel.Top = Page.Height / 2 - myPanel.Height / 2;

        }

        /// <summary>
        /// The navigation and toolbar callbacks below do nothing on this page.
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

        #endregion

        #region "Event Handlers"
        /// <summary>
        /// Disables every serial and WiFi input and hides the second address group.
        /// </summary>
        private void rbBluetooth_CheckedChanged(object sender, EventArgs e)
        {
            mainForm.cbConRS232.Enabled = false;
            mainForm.cbConRS232Baud.Enabled = false;
            mainForm.cbConRS232_2.Enabled = false;
            mainForm.cbConRS232Baud2.Enabled = false;
            mainForm.cbConWiFiMode.Enabled = false;
            mainForm.cbConNetName.Enabled = false;
            mainForm.gbIPAddr.Enabled = false;
            mainForm.gbIPAddr2.Enabled = false;
            mainForm.label121.Visible = false;
            mainForm.gbIPAddr2.Visible = false;

        }

        /// <summary>
        /// Selects the gas analyser. The layout changes before the Disconnect check run even while
        /// a device is connected; only the highlight, testDevice, the settings flags, the baud and
        /// the reload after that check are held back. The stored gas port and address are then
        /// reloaded through fillSettings, and the network list is seeded from the stored SSID.
        /// </summary>
        private void btnConGas_Click(object sender, EventArgs e)
        {
            // Both is offered only with combo, so leaving combo with Both checked falls back to
            // RS232, which runs rbRS232_CheckedChanged.
            if (mainForm.rbConBoth.Checked)
            {
                mainForm.rbConRS232.Checked = true;
            }

            mainForm.pbConSmokeSide.Visible = false;
            mainForm.rbConRS232.Enabled = true;

            // The WiFi mode can be chosen only while RS232 is not the selected link.
            if (mainForm.rbConRS232.Checked)
            {
                mainForm.cbConWiFiMode.Enabled = false;
            }
            else
            {
                mainForm.cbConWiFiMode.Enabled = true;
            }

            mainForm.label120.Visible = true;
            mainForm.label120.Text = "IP Address of Gas Analyser:";
            mainForm.label8.Text = "Com Port:";
            mainForm.gbIPAddr2.Visible = false;
            mainForm.label121.Visible = false;
            mainForm.gbIPAddr.Visible = true;
            mainForm.rbConBoth.Visible = false;
            mainForm.label34.Visible = false;
            mainForm.cbConRS232_2.Visible = false;


            // The connect button's caption is the record of an open session here.
            if (mainForm.btnConConnect.Text == "Disconnect")
            {
                Misc.MsgBox("Disconnect the currently connected device first.", MsgBoxStyle.Exclamation);
                return;
            }

            mainForm.btnConGas.BackColor = System.Drawing.Color.LightGreen;

            // The diagram shows the gas-side icon for WiFi, picked by the current mode index, or
            // the cable image for serial.
            if (mainForm.rbConWiFi.Checked)
            {
                mainForm.pbConGasSide.Visible = true;
                mainForm.pbConArrows.BackgroundImage = Properties.Resources.Arrow;
                if (mainForm.cbConWiFiMode.SelectedIndex == 0)
                {
                    mainForm.pbConGasSide.BackgroundImage = Properties.Resources.WiFi_icon1;
                }
                else
                {
                    mainForm.pbConGasSide.BackgroundImage = Properties.Resources.WiFi_Router;

                }

            }
            else
            {
                mainForm.pbConArrows.BackgroundImage = Properties.Resources.RS232_cable;
                mainForm.pbConGasSide.Visible = false;
            }

            mainForm.btnConSmoke.BackColor = System.Drawing.Color.White;
            mainForm.btnConCombo.BackColor = System.Drawing.Color.White;

            // These flags change in memory only; they reach storage when btnConConnect_Click calls
            // SaveSettings.
            testDevice = MeterType.mtGasAnalyser;
            settings.isGasAnalyser = true;
            settings.isCombo = false;
            // Baud index 2 becomes 115200 when connecting.
            mainForm.cbConRS232Baud.SelectedIndex = 2;
            // The smoke button is white by now, so fillSettings takes its gas branch and loads
            // rs232Port and ipaddr.
            fillSettings();

            // In mode index 0 the stored SSID is preselected only when the stored mode was WPA2
            // and the name fits the device, e.g. one starting with "AUTOGAS" for the gas analyser;
            // otherwise the list is emptied. The address group is hidden in this mode.
            if (mainForm.cbConWiFiMode.SelectedIndex == 0)
            {
                if (settings.wifimode == WiFiModes.wifiWPA2)
                {
                    if ((settings.isGasAnalyser && settings.ssidgas.StartsWith("AUTOGAS")))
                    {
                        mainForm.cbConNetName.Items.Add(settings.ssidgas);
                        mainForm.cbConNetName.SelectedIndex = 0;
                    }
                    else if ((settings.isGasAnalyser == false) && (settings.ssidgas.StartsWith("AUTOSMOKE")))
                    {
                        mainForm.cbConNetName.Items.Add(settings.ssidgas);
                        mainForm.cbConNetName.SelectedIndex = 0;
                    }
                    else
                    {
                        mainForm.cbConNetName.Items.Clear();
                    }
                }
                else
                {
                    mainForm.cbConNetName.Items.Clear();
                }

                mainForm.label120.Visible = false;
                mainForm.gbIPAddr.Visible = false;
                mainForm.label34.Visible = false;
                mainForm.cbConRS232_2.Visible = false;
            }
            else
            {
                // In router mode a stored non-WPA2 SSID is appended and index 0 selected.
                if (settings.wifimode != WiFiModes.wifiWPA2)
                {
                    mainForm.cbConNetName.Items.Add(settings.ssidgas);
                    mainForm.cbConNetName.SelectedIndex = 0;
                }

            }

        }
        /// <summary>
        /// Same steps as btnConGas_Click for the smoke meter: the flipped arrow and cable images,
        /// the smoke-side icon and baud index 1, which becomes 19200 on connect. This button is
        /// LightGreen by the time fillSettings runs, so it loads rs232Port2 and ipaddrsmoke into
        /// the single selector and address group.
        /// </summary>
        private void btnConSmoke_Click(object sender, EventArgs e)
        {
            if (mainForm.rbConBoth.Checked)
            {
                mainForm.rbConRS232.Checked = true;
            }

            mainForm.pbConGasSide.Visible = false;
            mainForm.rbConRS232.Enabled = true;

            if (mainForm.rbConRS232.Checked)
            {
                mainForm.cbConWiFiMode.Enabled = false;
            }
            else
            {
                mainForm.cbConWiFiMode.Enabled = true;
            }

            mainForm.label120.Visible = true;
            mainForm.label120.Text = "IP Address of Smoke Meter:";
            mainForm.label8.Text = "Com Port:";
            mainForm.gbIPAddr.Visible = true;
            mainForm.label121.Visible = false;
            mainForm.gbIPAddr2.Visible = false;
            mainForm.label143.Visible = false;
            mainForm.cbConDevice.Visible = false;
            mainForm.rbConBoth.Visible = false;
            mainForm.label34.Visible = false;
            mainForm.cbConRS232_2.Visible = false;

            if (mainForm.btnConConnect.Text == "Disconnect")
            {
                Misc.MsgBox("Disconnect the currently connected device first.", MsgBoxStyle.Exclamation);
                return;
            }

            mainForm.btnConSmoke.BackColor = System.Drawing.Color.LightGreen;

            if (mainForm.rbConWiFi.Checked)
            {
                mainForm.pbConSmokeSide.Visible = true;
                mainForm.pbConArrows.BackgroundImage = Properties.Resources.Arrow_Flip;
                if (mainForm.cbConWiFiMode.SelectedIndex == 0)
                {
                    mainForm.pbConSmokeSide.BackgroundImage = Properties.Resources.WiFi_icon1;
                }
                else
                {
                    mainForm.pbConSmokeSide.BackgroundImage = Properties.Resources.WiFi_Router;

                }
            }
            else
            {
                mainForm.pbConArrows.BackgroundImage = Properties.Resources.RS232_cable_Flip;
                mainForm.pbConSmokeSide.Visible = false;
            }

            mainForm.btnConGas.BackColor = System.Drawing.Color.White;
            mainForm.btnConCombo.BackColor = System.Drawing.Color.White;

            // The stored SSID checks that follow use isGasAnalyser, now false, so only names
            // starting with "AUTOSMOKE" are preselected.
            testDevice = MeterType.mtSmokeMeter;
            settings.isGasAnalyser = false;
            settings.isCombo = false;
            mainForm.cbConRS232Baud.SelectedIndex = 1;
            fillSettings();

            if (mainForm.cbConWiFiMode.SelectedIndex == 0)
            {
                if (settings.wifimode == WiFiModes.wifiWPA2)
                {
                    if ((settings.isGasAnalyser && settings.ssidgas.StartsWith("AUTOGAS")))
                    {
                        mainForm.cbConNetName.Items.Add(settings.ssidgas);
                        mainForm.cbConNetName.SelectedIndex = 0;
                    }
                    else if ((settings.isGasAnalyser == false) && (settings.ssidgas.StartsWith("AUTOSMOKE")))
                    {
                        mainForm.cbConNetName.Items.Add(settings.ssidgas);
                        mainForm.cbConNetName.SelectedIndex = 0;

                    }
                    else
                    {
                        mainForm.cbConNetName.Items.Clear();
                    }
                }
                else
                {
                    mainForm.cbConNetName.Items.Clear();
                }

                mainForm.label120.Visible = false;
                mainForm.gbIPAddr.Visible = false;
            }
            else
            {
                if (settings.wifimode != WiFiModes.wifiWPA2)
                {
                    mainForm.cbConNetName.Items.Add(settings.ssidgas);
                    mainForm.cbConNetName.SelectedIndex = 0;
                }

            }

        }

        /// <summary>
        /// Selects the combined setup. With WiFi checked the mode is forced to index 1, so combo
        /// over WiFi uses the non-WPA2 mode with two address groups. The gas analyser keeps
        /// cbConRS232 at baud index 2 and the smoke meter cbConRS232_2 at index 1.
        /// </summary>
        private void btnConCombo_Click(object sender, EventArgs e)
        {
            mainForm.pbConGasSide.Visible = true;
            mainForm.pbConSmokeSide.Visible = true;
            mainForm.label34.Visible = true;
            mainForm.cbConRS232_2.Visible = true;

            // Under Both the WiFi mode can still be chosen; in plain combo it is fixed by the link
            // handlers.
            if (mainForm.rbConBoth.Checked)
            {
                mainForm.cbConWiFiMode.Enabled = true;
            }
            else
            {
                mainForm.cbConWiFiMode.Enabled = false;
            }

            mainForm.rbConBoth.Visible = true;



            // As with the other device buttons, the visibility changes above already took effect
            // even if this check stops here.
            if (mainForm.btnConConnect.Text == "Disconnect")
            {
                Misc.MsgBox("Disconnect the currently connected device first.", MsgBoxStyle.Exclamation);
                return;
            }

            if (mainForm.rbConWiFi.Checked)
            {
                // Changing the index runs cbConWiFiMode_SelectedIndexChanged, which clears the
                // address boxes before fillSettings below refills them.
                mainForm.cbConWiFiMode.SelectedIndex = 1;
            }

            mainForm.btnConCombo.BackColor = System.Drawing.Color.LightGreen;
            mainForm.btnConGas.BackColor = System.Drawing.Color.White;
            mainForm.btnConSmoke.BackColor = System.Drawing.Color.White;

            // Both shows the straight cable with icons on both sides, WiFi the straight arrow, and
            // plain serial the straight cable with no side icons.
            if (mainForm.rbConBoth.Checked)
            {
                mainForm.pbConArrows.BackgroundImage = Properties.Resources.RS232_cable_Straight;

                if (mainForm.cbConWiFiMode.SelectedIndex == 0)
                {
                    mainForm.pbConGasSide.BackgroundImage = Properties.Resources.WiFi_icon1;
                    mainForm.pbConSmokeSide.BackgroundImage = Properties.Resources.WiFi_icon1;
                }
                else
                {
                    mainForm.pbConGasSide.BackgroundImage = Properties.Resources.WiFi_Router;
                    mainForm.pbConSmokeSide.BackgroundImage = Properties.Resources.WiFi_Router;
                }
            }
            else if (mainForm.rbConWiFi.Checked)
            {
                mainForm.pbConGasSide.Visible = true;
                mainForm.pbConArrows.BackgroundImage = Properties.Resources.Arrow_Straight;

                if (mainForm.cbConWiFiMode.SelectedIndex == 0)
                {
                    mainForm.pbConGasSide.BackgroundImage = Properties.Resources.WiFi_icon1;
                    mainForm.pbConSmokeSide.BackgroundImage = Properties.Resources.WiFi_icon1;
                }
                else
                {
                    mainForm.pbConGasSide.BackgroundImage = Properties.Resources.WiFi_Router;
                    mainForm.pbConSmokeSide.BackgroundImage = Properties.Resources.WiFi_Router;
                }
            }
            else
            {
                mainForm.pbConArrows.BackgroundImage = Properties.Resources.RS232_cable_Straight;
                mainForm.pbConGasSide.Visible = false;
                mainForm.pbConSmokeSide.Visible = false;
            }

            // Only isCombo is set here; testDevice and isGasAnalyser are set later by
            // btnConConnect_Click from the highlighted button.
            settings.isCombo = true;
            mainForm.label120.Text = "IP Address of Gas Analyser:";
            mainForm.cbConRS232Baud.SelectedIndex = 2;
            mainForm.cbConRS232Baud2.SelectedIndex = 1;

            // In combo the first selector is the gas port and the second the smoke port.
            mainForm.label8.Text = "Gas Com Port:";


            // Under Both one selector serves whichever device cbConDevice puts on serial, so the
            // second one is hidden; over plain RS232 the address group is disabled.
            if (mainForm.rbConBoth.Checked)
            {
                mainForm.label34.Visible = false;
                mainForm.cbConRS232_2.Visible = false;
            }
            else if (mainForm.rbConRS232.Checked)
            {
                mainForm.gbIPAddr.Enabled = false;
            }

            // The second address group is needed only in mode index 1; in index 0 both groups are
            // hidden.
            if (mainForm.cbConWiFiMode.SelectedIndex == 0)
            {
                mainForm.label121.Visible = false;
                mainForm.gbIPAddr2.Visible = false;
            }
            else
            {
                mainForm.label121.Visible = true;
                mainForm.gbIPAddr2.Visible = true;
                if (mainForm.rbConWiFi.Checked)
                {
                    mainForm.gbIPAddr2.Enabled = true;
                }
            }

            fillSettings();
            if (settings.wifimode != WiFiModes.wifiWPA2)
            {
                mainForm.cbConNetName.Items.Add(settings.ssidgas);
                mainForm.cbConNetName.SelectedIndex = 0;
            }
        }

        /// <summary>
        /// Runs when the RS232 radio gains or loses its check. It enables COM selection, keeps both
        /// baud lists disabled since the baud is fixed by the device button, and disables the WiFi
        /// inputs. Combo shows both COM selectors, while single mode hides the second device's
        /// controls.
        /// </summary>
        private void rbRS232_CheckedChanged(object sender, EventArgs e)
        {
            mainForm.cbConRS232.Enabled = true;
            mainForm.cbConRS232_2.Enabled = true;
            mainForm.cbConRS232Baud.Enabled = false;
            mainForm.cbConRS232Baud2.Enabled = false;
            mainForm.cbConWiFiMode.Enabled = false;
            mainForm.cbConNetName.Enabled = false;
            mainForm.gbIPAddr.Enabled = false;
            mainForm.gbIPAddr2.Enabled = false;

            if (settings.isCombo == true)
            {
                mainForm.label8.Text = "Gas Com Port:";
                mainForm.cbConRS232_2.Visible = true;
                mainForm.label34.Visible = true;
                mainForm.cbConDevice.Visible = false;
                mainForm.label143.Visible = false;
            }
            else
            {
                mainForm.cbConRS232_2.Visible = false;
                mainForm.label34.Visible = false;
                mainForm.gbIPAddr2.Visible = false;
                mainForm.label121.Visible = false;
            }



            // Because this handler also runs when RS232 loses its check, the diagram is drawn for
            // whichever link rbConWiFi now reports.
            if (mainForm.rbConWiFi.Checked)
            {
                if (settings.isCombo == true)
                {
                    mainForm.pbConArrows.BackgroundImage = Properties.Resources.RS232_cable_Straight;
                    mainForm.pbConGasSide.Visible = false;
                    mainForm.pbConSmokeSide.Visible = false;
                }
                else if (settings.isGasAnalyser == true)
                {
                    mainForm.pbConGasSide.Visible = true;
                    mainForm.pbConArrows.BackgroundImage = Properties.Resources.Arrow;
                    if (mainForm.cbConWiFiMode.SelectedIndex == 0)
                    {
                        mainForm.pbConGasSide.BackgroundImage = Properties.Resources.WiFi_icon1;
                    }
                    else
                    {
                        mainForm.pbConGasSide.BackgroundImage = Properties.Resources.WiFi_Router;

                    }
                }
                else
                {
                    mainForm.pbConSmokeSide.Visible = true;
                    mainForm.pbConArrows.BackgroundImage = Properties.Resources.Arrow_Flip;
                    if (mainForm.cbConWiFiMode.SelectedIndex == 0)
                    {
                        mainForm.pbConSmokeSide.BackgroundImage = Properties.Resources.WiFi_icon1;
                    }
                    else
                    {
                        mainForm.pbConSmokeSide.BackgroundImage = Properties.Resources.WiFi_Router;
                    }
                }

            }
            else
            {
                mainForm.pbConGasSide.Visible = false;
                mainForm.pbConSmokeSide.Visible = false;
                if (settings.isCombo)
                {
                    mainForm.pbConArrows.BackgroundImage = Properties.Resources.RS232_cable_Straight;
                }
                else
                {
                    if (settings.isGasAnalyser == true)
                    {
                        mainForm.pbConArrows.BackgroundImage = Properties.Resources.RS232_cable;
                    }
                    else
                    {
                        mainForm.pbConArrows.BackgroundImage = Properties.Resources.RS232_cable_Flip;
                    }
                }
            }

            // Reloads the stored ports and addresses for the selected device.
            fillSettings();

        }
        /// <summary>
        /// Runs when the WiFi radio gains or loses its check. It disables COM selection, enables
        /// the network box and the first address group, and empties the network list so a click
        /// must rescan it.
        /// </summary>
        private void rbWiFi_CheckedChanged(object sender, EventArgs e)
        {
            mainForm.cbConRS232.Enabled = false;
            mainForm.cbConRS232_2.Enabled = false;
            mainForm.cbConDevice.Enabled = false;
            mainForm.cbConNetName.Enabled = true;
            mainForm.gbIPAddr.Enabled = true;
            mainForm.cbConNetName.Items.Clear();

            // Single mode leaves the WiFi mode free and hides the second group. Combo forces mode
            // index 1 and shows both groups, which can run the mode handler and clear the address
            // boxes.
            if (settings.isCombo == false)
            {
                mainForm.cbConWiFiMode.Enabled = true;
                mainForm.label121.Visible = false;
                mainForm.gbIPAddr2.Visible = false;
                mainForm.gbIPAddr2.Enabled = false;
            }
            else
            {
                mainForm.cbConWiFiMode.SelectedIndex = 1;
                mainForm.cbConWiFiMode.Enabled = false;
                mainForm.label120.Text = "IP Address of Gas Analyser";
                mainForm.label121.Visible = true;
                mainForm.gbIPAddr2.Visible = true;
                mainForm.gbIPAddr2.Enabled = true;
            }

            if (mainForm.rbConWiFi.Checked)
            {
                if (settings.isCombo == true)
                {
                    mainForm.pbConGasSide.Visible = true;
                    mainForm.pbConSmokeSide.Visible = true;
                    mainForm.pbConArrows.BackgroundImage = Properties.Resources.Arrow_Straight;
                    if (mainForm.cbConWiFiMode.SelectedIndex == 0)
                    {
                        mainForm.pbConGasSide.BackgroundImage = Properties.Resources.WiFi_icon1;
                        mainForm.pbConSmokeSide.BackgroundImage = Properties.Resources.WiFi_icon1;
                    }
                    else
                    {
                        mainForm.pbConGasSide.BackgroundImage = Properties.Resources.WiFi_Router;
                        mainForm.pbConSmokeSide.BackgroundImage = Properties.Resources.WiFi_Router;

                    }

                }
                else if (settings.isGasAnalyser == true)
                {
                    mainForm.pbConGasSide.Visible = true;
                    mainForm.pbConArrows.BackgroundImage = Properties.Resources.Arrow;
                    if (mainForm.cbConWiFiMode.SelectedIndex == 0)
                    {
                        mainForm.pbConGasSide.BackgroundImage = Properties.Resources.WiFi_icon1;
                    }
                    else
                    {
                        mainForm.pbConGasSide.BackgroundImage = Properties.Resources.WiFi_Router;

                    }
                }
                else
                {
                    mainForm.pbConSmokeSide.Visible = true;
                    mainForm.pbConArrows.BackgroundImage = Properties.Resources.Arrow_Flip;
                    if (mainForm.cbConWiFiMode.SelectedIndex == 0)
                    {
                        mainForm.pbConSmokeSide.BackgroundImage = Properties.Resources.WiFi_icon1;
                    }
                    else
                    {
                        mainForm.pbConSmokeSide.BackgroundImage = Properties.Resources.WiFi_Router;
                    }

                }

            }
            else
            {
                // When WiFi is being unchecked, the cable image for the single device is drawn and
                // the stored values are reloaded.
                mainForm.pbConGasSide.Visible = false;
                mainForm.pbConSmokeSide.Visible = false;
                if (settings.isGasAnalyser == true)
                {
                    mainForm.pbConArrows.BackgroundImage = Properties.Resources.RS232_cable;
                }
                else
                {
                    mainForm.pbConArrows.BackgroundImage = Properties.Resources.RS232_cable_Flip;
                }

                fillSettings();
            }

            // Same finishing steps as the device buttons: mode index 0 preselects a stored SSID
            // whose prefix fits the device and hides both address groups; router mode appends a
            // stored non-WPA2 SSID and reloads stored addresses through fillSettings.
            if (mainForm.cbConWiFiMode.SelectedIndex == 0)
            {
                if (settings.wifimode == WiFiModes.wifiWPA2)
                {
                    if ((settings.isGasAnalyser == true) && (settings.ssidgas.StartsWith("AUTOGAS")))
                    {
                        mainForm.cbConNetName.Items.Add(settings.ssidgas);
                        mainForm.cbConNetName.SelectedIndex = 0;
                    }
                    else if ((settings.isGasAnalyser == false) && (settings.ssidgas.StartsWith("AUTOSMOKE")))
                    {
                        mainForm.cbConNetName.Items.Add(settings.ssidgas);
                        mainForm.cbConNetName.SelectedIndex = 0;
                    }
                }

                mainForm.label120.Visible = false;
                mainForm.label121.Visible = false;
                mainForm.gbIPAddr.Visible = false;
                mainForm.gbIPAddr2.Visible = false;
            }
            else
            {
                if (settings.wifimode != WiFiModes.wifiWPA2)
                {
                    mainForm.cbConNetName.Items.Add(settings.ssidgas);
                    mainForm.cbConNetName.SelectedIndex = 0;
                    fillSettings();
                }
            }


        }
        /// <summary>
        /// Under Both the combo is split across links: one device uses the single COM selector and
        /// the other WiFi, as chosen by cbConDevice. The second COM selector and address group are
        /// hidden; the baud list is enabled, though btnConConnect_Click fixes 115200 in this mode.
        /// </summary>
        private void rbBoth_CheckChanged(object sender, EventArgs e)
        {
            mainForm.cbConRS232.Enabled = true;
            mainForm.cbConRS232Baud.Enabled = true;
            mainForm.label8.Text = "Com Port:";
            mainForm.cbConRS232_2.Visible = false;
            mainForm.label34.Visible = false;
            mainForm.cbConDevice.Visible = true;
            mainForm.cbConDevice.Enabled = true;
            mainForm.label143.Visible = true;
            mainForm.cbConWiFiMode.Enabled = true;
            mainForm.gbIPAddr.Enabled = true;
            mainForm.label120.Text = "IP Address";
            mainForm.gbIPAddr2.Visible = false;
            mainForm.label121.Visible = false;

            mainForm.cbConNetName.Enabled = true;
            // Both icons and the straight arrow are drawn only while Both is checked, with the
            // icon set by the current WiFi mode.
            if (mainForm.rbConBoth.Checked)
            {
                mainForm.pbConGasSide.Visible = true;
                mainForm.pbConSmokeSide.Visible = true;
                mainForm.pbConArrows.Visible = true;

                mainForm.pbConArrows.BackgroundImage = Properties.Resources.Arrow_Straight;

                if (mainForm.cbConWiFiMode.SelectedIndex == 0)
                {
                    mainForm.pbConGasSide.BackgroundImage = Properties.Resources.WiFi_icon1;
                    mainForm.pbConSmokeSide.BackgroundImage = Properties.Resources.WiFi_icon1;
                }
                else
                {
                    mainForm.pbConGasSide.BackgroundImage = Properties.Resources.WiFi_Router;
                    mainForm.pbConSmokeSide.BackgroundImage = Properties.Resources.WiFi_Router;
                }
            }

            fillSettings();
        }
        /// <summary>
        /// Changing which device is on serial swaps the COM and address values shown, through
        /// fillSettings.
        /// </summary>
        private void cbConDevice_SelectedIndexChanged(object sender, EventArgs e)
        {
            fillSettings();
        }
        /// <summary>
        /// Index 0 (WPA2, straight to the device) empties the network list, shows WiFi_icon1 on the
        /// sides in use, preselects a fitting stored SSID, hides both address groups and sets every
        /// octet to "10". Index 1 (router) clears all octets, shows the address groups and router
        /// icons. In single mode the side to redraw is taken from the gas button's colour.
        /// </summary>
        private void cbConWiFiMode_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (mainForm.cbConWiFiMode.SelectedIndex == 0)
            {
                mainForm.cbConNetName.Items.Clear();

                if (settings.isCombo == true)
                {
                    mainForm.pbConGasSide.BackgroundImage = Properties.Resources.WiFi_icon1;
                    mainForm.pbConSmokeSide.BackgroundImage = Properties.Resources.WiFi_icon1;
                }
                else if (mainForm.btnConGas.BackColor == System.Drawing.Color.LightGreen)
                {
                    mainForm.pbConGasSide.BackgroundImage = Properties.Resources.WiFi_icon1;

                }
                else
                {
                    mainForm.pbConSmokeSide.BackgroundImage = Properties.Resources.WiFi_icon1;

                }

                if (settings.wifimode == WiFiModes.wifiWPA2)
                {
                    
                    if ((settings.isGasAnalyser == true) && (settings.ssidgas.StartsWith("AUTOGAS")))
                    {
                        mainForm.cbConNetName.Items.Add(settings.ssidgas);
                        mainForm.cbConNetName.SelectedIndex = 0;
                    }
                    else if ((settings.isGasAnalyser == false) && (settings.ssidgas.StartsWith("AUTOSMOKE")))
                    {
                        mainForm.cbConNetName.Items.Add(settings.ssidgas);
                        mainForm.cbConNetName.SelectedIndex = 0;
                    }
                }

                mainForm.label120.Visible = false;
                mainForm.label121.Visible = false;
                mainForm.gbIPAddr.Visible = false;
                // "10" passes every octet check, including the first and fourth, which refuse 0.
                mainForm.IPAddr1.Text = "10";
                mainForm.IPAddr2.Text = "10";
                mainForm.IPAddr3.Text = "10";
                mainForm.IPAddr4.Text = "10";

                mainForm.gbIPAddr2.Visible = false;
                mainForm.IPAddr2_1.Text = "10";
                mainForm.IPAddr2_2.Text = "10";
                mainForm.IPAddr2_3.Text = "10";
                mainForm.IPAddr2_4.Text = "10";

            }
            else
            {

                // Clear sets empty text, which the octet checks skip, so no message appears.
                mainForm.cbConNetName.Items.Clear();
                mainForm.IPAddr1.Clear();
                mainForm.IPAddr2.Clear();
                mainForm.IPAddr3.Clear();
                mainForm.IPAddr4.Clear();
                mainForm.IPAddr2_1.Clear();
                mainForm.IPAddr2_2.Clear();
                mainForm.IPAddr2_3.Clear();
                mainForm.IPAddr2_4.Clear();

                mainForm.label120.Visible = true;
                mainForm.gbIPAddr.Visible = true;

                // The second group is shown unless Both is checked and then hidden again for
                // single mode, so it stays visible only for combo without Both.
                if (!mainForm.rbConBoth.Checked)
                {
                    mainForm.gbIPAddr2.Visible = true;
                }

                mainForm.gbIPAddr.Enabled = true;

                if (settings.isCombo == false)
                {
                    mainForm.label121.Visible = false;
                    mainForm.gbIPAddr2.Visible = false;
                }
                if (settings.isCombo == true)
                {
                    mainForm.pbConGasSide.BackgroundImage = Properties.Resources.WiFi_Router;
                    mainForm.pbConSmokeSide.BackgroundImage = Properties.Resources.WiFi_Router;
                }
                else if (mainForm.btnConGas.BackColor == System.Drawing.Color.LightGreen)
                {
                    mainForm.pbConGasSide.BackgroundImage = Properties.Resources.WiFi_Router;

                }
                else
                {
                    mainForm.pbConSmokeSide.BackgroundImage = Properties.Resources.WiFi_Router;

                }

            }

            // Runs for either index: a stored non-WPA2 SSID is appended and selected, and
            // fillSettings writes the stored addresses over the octets just set or cleared.
            if (settings.wifimode != WiFiModes.wifiWPA2)
            {
                mainForm.cbConNetName.Items.Add(settings.ssidgas);
                mainForm.cbConNetName.SelectedIndex = 0;
                fillSettings();
            }

        }

        /// <summary>
        /// Copies stored ports and addresses into the controls for the selected device. With smoke
        /// highlighted, cbConRS232 and the first group take rs232Port2 and ipaddrsmoke. Otherwise,
        /// under Both, index 0 shows the gas port with the smoke address, because
        /// btnConConnect_Click puts the smoke meter on WiFi for index 0, and index 1 is the
        /// reverse. Without Both, both address groups are filled. IndexOf gives -1 for a port that
        /// is not in the list, which leaves nothing selected.
        /// </summary>
        private void fillSettings()
        {
            if (mainForm.btnConSmoke.BackColor== System.Drawing.Color.White)
            {

                if (mainForm.rbConBoth.Checked)
                {
                    if (mainForm.cbConDevice.SelectedIndex == 0)
                    {
                        mainForm.cbConRS232.SelectedIndex = mainForm.cbConRS232.Items.IndexOf(settings.rs232Port);
                        mainForm.IPAddr1.Text = settings.ipaddrsmoke.Split('.')[0];
                        mainForm.IPAddr2.Text = settings.ipaddrsmoke.Split('.')[1];
                        mainForm.IPAddr3.Text = settings.ipaddrsmoke.Split('.')[2];
                        mainForm.IPAddr4.Text = settings.ipaddrsmoke.Split('.')[3];

                    }
                    else
                    {
                        mainForm.cbConRS232.SelectedIndex = mainForm.cbConRS232.Items.IndexOf(settings.rs232Port2);
                        mainForm.IPAddr1.Text = settings.ipaddr.Split('.')[0];
                        mainForm.IPAddr2.Text = settings.ipaddr.Split('.')[1];
                        mainForm.IPAddr3.Text = settings.ipaddr.Split('.')[2];
                        mainForm.IPAddr4.Text = settings.ipaddr.Split('.')[3];
                    }

                }
                else
                {
                    // The COM selections are restored only when cbConDevice is hidden.
                    if (mainForm.cbConDevice.Visible == false)
                    {
                        mainForm.cbConRS232.SelectedIndex = mainForm.cbConRS232.Items.IndexOf(settings.rs232Port);
                        // rs232Port2 is looked up in cbConRS232, and the index is valid for
                        // cbConRS232_2 because onPageInit fills both lists identically.
                        mainForm.cbConRS232_2.SelectedIndex = mainForm.cbConRS232.Items.IndexOf(settings.rs232Port2);
                    }
                    mainForm.IPAddr1.Text = settings.ipaddr.Split('.')[0];
                    mainForm.IPAddr2.Text = settings.ipaddr.Split('.')[1];
                    mainForm.IPAddr3.Text = settings.ipaddr.Split('.')[2];
                    mainForm.IPAddr4.Text = settings.ipaddr.Split('.')[3];
                    mainForm.IPAddr2_1.Text = settings.ipaddrsmoke.Split('.')[0];
                    mainForm.IPAddr2_2.Text = settings.ipaddrsmoke.Split('.')[1];
                    mainForm.IPAddr2_3.Text = settings.ipaddrsmoke.Split('.')[2];
                    mainForm.IPAddr2_4.Text = settings.ipaddrsmoke.Split('.')[3];
                }
            }
            else
            {
                mainForm.cbConRS232.SelectedIndex = mainForm.cbConRS232.Items.IndexOf(settings.rs232Port2);
                mainForm.IPAddr1.Text = settings.ipaddrsmoke.Split('.')[0];
                mainForm.IPAddr2.Text = settings.ipaddrsmoke.Split('.')[1];
                mainForm.IPAddr3.Text = settings.ipaddrsmoke.Split('.')[2];
                mainForm.IPAddr4.Text = settings.ipaddrsmoke.Split('.')[3];
            }
        }

        /// <summary>
        /// Rescans WiFi networks each time the network box is clicked, and a new balloon ToolTip is
        /// created and attached on every click.
        /// </summary>
        private void cbConNetName_Click(object sender, EventArgs ex)
        {

            // Get ready for ToolTip
            var toolTip1 = new ToolTip
            {
                Active = true,
                AutoPopDelay = 8000,
                InitialDelay = 400,
                IsBalloon = true,
                ToolTipIcon = ToolTipIcon.Info
            };

            toolTip1.SetToolTip(mainForm.cbConNetName, "If network cannot be found on the list, check whether it is available in Window's list of currently available WiFi networks\n"
                + "by clicking the network icon located on the right side of your taskbar."
            );
            // Mode index 1 asks wifi_load for router networks; any other index asks for device
            // networks.
            if (mainForm.cbConWiFiMode.SelectedIndex == 1)
            {
                mainForm.cbConNetName.Items.Clear();
                wifi_load(WiFiModes.wifiAd);
            }
            else
            {
                mainForm.cbConNetName.Items.Clear();
                wifi_load(WiFiModes.wifiWPA2);
            }
        }

        /// <summary>
        /// Checks the first octet as the user types. Empty text is skipped, text that int.Parse
        /// rejects shows a message, and 0 or anything above 255 is also refused; the box is then
        /// cleared and refocused. Clearing raises TextChanged again with empty text, which the
        /// first check lets through. E.g. typing "25" then "6" gives "256", which is cleared.
        /// </summary>
        private void IPAddr1_TextChanged(object sender, EventArgs e)
        {
            var str = mainForm.IPAddr1.Text;
            if (str != "")
            {
                int strconv;
                try
                {
                    strconv = int.Parse(str);
                }
                catch
                {
                    MessageBox.Show("Input should be numeric.");
                    mainForm.IPAddr1.Clear();
                    mainForm.IPAddr1.Focus();
                    return;

                }
                // The first octet refuses 0, while the second and third accept it.
                if ((strconv == 0) || (strconv > 255))
                {
                    MessageBox.Show("Input value should be between 1 - 255");
                    mainForm.IPAddr1.Clear();
                    mainForm.IPAddr1.Focus();
                }
            }


        }
        /// <summary>
        /// Same checks as the first octet, except that 0 is accepted.
        /// </summary>
        private void IPAddr2_TextChanged(object sender, EventArgs e)
        {
            var str = mainForm.IPAddr2.Text;
            if (str != "")
            {
                int strconv;
                try
                {
                    strconv = int.Parse(str);
                }
                catch
                {
                    MessageBox.Show("Input should be numeric.");
                    mainForm.IPAddr2.Clear();
                    mainForm.IPAddr2.Focus();
                    return;

                }
                if ((strconv > 255))
                {
                    MessageBox.Show("Input value should be between 0 - 255");
                    mainForm.IPAddr2.Clear();
                    mainForm.IPAddr2.Focus();
                }
            }

        }
        /// <summary>
        /// Third octet: 0 is accepted, values above 255 are refused.
        /// </summary>
        private void IPAddr3_TextChanged(object sender, EventArgs e)
        {
            var str = mainForm.IPAddr3.Text;
            if (str != "")
            {
                int strconv;
                try
                {
                    strconv = int.Parse(str);
                }
                catch
                {
                    MessageBox.Show("Input should be numeric.");
                    mainForm.IPAddr3.Clear();
                    mainForm.IPAddr3.Focus();
                    return;

                }
                if (strconv > 255)
                {
                    MessageBox.Show("Input value should be between 0 - 255");
                    mainForm.IPAddr3.Clear();
                    mainForm.IPAddr3.Focus();
                }
            }

        }
        /// <summary>
        /// The fourth octet refuses 0, like the first.
        /// </summary>
        private void IPAddr4_TextChanged(object sender, EventArgs e)
        {
            var str = mainForm.IPAddr4.Text;
            if (str != "")
            {
                int strconv;

                try
                {
                    strconv = int.Parse(str);
                }
                catch
                {
                    MessageBox.Show("Input should be numeric.");
                    mainForm.IPAddr4.Clear();
                    mainForm.IPAddr4.Focus();
                    return;

                }
                if ((strconv == 0) || (strconv > 255))
                {
                    MessageBox.Show("Input value should be between 1 - 255");
                    mainForm.IPAddr4.Clear();
                    mainForm.IPAddr4.Focus();

                }
            }
        }

        /// <summary>
        /// The second address group uses the same rule for each position: the first and fourth
        /// octets refuse 0, and the second and third accept it.
        /// </summary>
        private void IPAddr2_1_TextChanged(object sender, EventArgs e)
        {
            var str = mainForm.IPAddr2_1.Text;
            if (str != "")
            {
                int strconv;
                try
                {
                    strconv = int.Parse(str);
                }
                catch
                {
                    MessageBox.Show("Input should be numeric.");
                    mainForm.IPAddr2_1.Clear();
                    mainForm.IPAddr2_1.Focus();
                    return;

                }
                if ((strconv == 0) || (strconv > 255))
                {
                    MessageBox.Show("Input value should be between 1 - 255");
                    mainForm.IPAddr2_1.Clear();
                    mainForm.IPAddr2_1.Focus();
                }
            }


        }
        /// <summary>
        /// Second octet of the second group: 0 is accepted.
        /// </summary>
        private void IPAddr2_2_TextChanged(object sender, EventArgs e)
        {
            var str = mainForm.IPAddr2_2.Text;
            if (str != "")
            {
                int strconv;
                try
                {
                    strconv = int.Parse(str);
                }
                catch
                {
                    MessageBox.Show("Input should be numeric.");
                    mainForm.IPAddr2_2.Clear();
                    mainForm.IPAddr2_2.Focus();
                    return;

                }
                if ((strconv > 255))
                {
                    MessageBox.Show("Input value should be between 0 - 255");
                    mainForm.IPAddr2_2.Clear();
                    mainForm.IPAddr2_2.Focus();
                }
            }

        }
        /// <summary>
        /// Third octet of the second group: 0 is accepted.
        /// </summary>
        private void IPAddr2_3_TextChanged(object sender, EventArgs e)
        {
            var str = mainForm.IPAddr2_3.Text;
            if (str != "")
            {
                int strconv;
                try
                {
                    strconv = int.Parse(str);
                }
                catch
                {
                    MessageBox.Show("Input should be numeric.");
                    mainForm.IPAddr2_3.Clear();
                    mainForm.IPAddr2_3.Focus();
                    return;

                }
                if (strconv > 255)
                {
                    MessageBox.Show("Input value should be between 0 - 255");
                    mainForm.IPAddr2_3.Clear();
                    mainForm.IPAddr2_3.Focus();
                }
            }

        }
        /// <summary>
        /// Fourth octet of the second group: 0 is refused.
        /// </summary>
        private void IPAddr2_4_TextChanged(object sender, EventArgs e)
        {
            var str = mainForm.IPAddr2_4.Text;

            if (str != "")
            {
                int strconv;

                try
                {
                    strconv = int.Parse(str);
                }
                catch
                {
                    MessageBox.Show("Input should be numeric.");
                    mainForm.IPAddr2_4.Clear();
                    mainForm.IPAddr2_4.Focus();
                    return;

                }
                if ((strconv == 0) || (strconv > 255))
                {
                    MessageBox.Show("Input value should be between 1 - 255");
                    mainForm.IPAddr2_4.Clear();
                    mainForm.IPAddr2_4.Focus();

                }
            }
        }

        /// <summary>
        /// Each Leave handler selects all text in its own octet box.
        /// </summary>
        private void IPAddr1_Leave(object sender, EventArgs e)
        {
            mainForm.IPAddr1.SelectAll();
        }
        private void IPAddr2_Leave(object sender, EventArgs e)
        {
            mainForm.IPAddr2.SelectAll();
        }
        private void IPAddr3_Leave(object sender, EventArgs e)
        {
            mainForm.IPAddr3.SelectAll();
        }
        private void IPAddr4_Leave(object sender, EventArgs e)
        {
            mainForm.IPAddr4.SelectAll();
        }

        private void IPAddr2_1_Leave(object sender, EventArgs e)
        {
            mainForm.IPAddr2_1.SelectAll();
        }
        private void IPAddr2_2_Leave(object sender, EventArgs e)
        {
            mainForm.IPAddr2_2.SelectAll();
        }
        private void IPAddr2_3_Leave(object sender, EventArgs e)
        {
            mainForm.IPAddr2_3.SelectAll();
        }
        private void IPAddr2_4_Leave(object sender, EventArgs e)
        {
            mainForm.IPAddr2_4.SelectAll();
        }

        /// <summary>
        /// Fills cbConNetName from a fresh scan; a scan that throws shows a message and leaves the
        /// list empty. In mode wifiAd it lists networks whose names contain neither "AUTOGAS" nor
        /// "AUTOSMOKE", showing a blank name as "Hidden Network". In any other mode it lists device
        /// networks: both kinds for combo, "AUTOGAS" names for the gas analyser and "AUTOSMOKE"
        /// names for the smoke meter.
        /// </summary>
        private void wifi_load(WiFiModes wifiMode)
        {
            // Settings are read fresh here, so the isCombo and isGasAnalyser values last set by
            // the device buttons decide the filter.
            GasSettings settings = mainForm.getSettings();
            mainForm.cbConNetName.Items.Clear();
            wifi = new Wifi();

            IEnumerable<AccessPoint> accessPoints;
            try
            {
                accessPoints = wifi.GetAccessPoints();
            }
            catch (Exception)
            {
                Misc.MsgBox("Your computer is not connected to WiFi. Please turn WiFi on and try again.");
                return;
            }

            foreach (AccessPoint ap in accessPoints)
            {

                ListViewItem item = new ListViewItem(ap.Name);
                item.SubItems.Add(ap.SignalStrength.ToString() + "'''");
                item.Tag = ap;
                // Names are matched with Contains, so the prefix may sit anywhere in the network
                // name.
                if (wifiMode == WiFiModes.wifiAd)
                {
                    if (!ap.Name.Contains("AUTOGAS") && !ap.Name.Contains("AUTOSMOKE"))
                    {
                        if (ap.Name == "") mainForm.cbConNetName.Items.Add("Hidden Network");
                        else mainForm.cbConNetName.Items.Add(ap.Name);
                    }
                }
                else if (settings.isCombo)
                {
                    if (ap.Name.Contains("AUTOGAS") || ap.Name.Contains("AUTOSMOKE"))
                    {
                        mainForm.cbConNetName.Items.Add(ap.Name);
                    }
                }
                else if (settings.isGasAnalyser)
                {
                    if (ap.Name.Contains("AUTOGAS"))
                    {
                        mainForm.cbConNetName.Items.Add(ap.Name);
                    }
                }
                else if (ap.Name.Contains("AUTOSMOKE"))
                {
                    mainForm.cbConNetName.Items.Add(ap.Name);
                }

            }

        }

        /// <summary>
        /// Prefixes "Status: " and forces a repaint so the text shows even when the caller blocks
        /// the UI thread next, as the disconnect path does with its one-second sleep; the 10 ms
        /// sleep also runs on the caller's thread.
        /// </summary>
        private void DisplayStatusMsg(string msg)
        {
            mainForm.lblStatus.Text = "Status: " + msg;
            mainForm.lblStatus.Refresh();
            Thread.Sleep(10);
        }

        #region Login Module
        /// <summary>
        /// Stops an attempt, or resets the page after one has failed. The module is marked offline
        /// and the caption set back to Connect. If a worker exists, the serial port and the gas
        /// meter are closed, each in its own try so a failure in one does not skip the rest, before
        /// the thread is aborted. The page then shows Not connected, isConnecting is cleared, the
        /// main form's tmrConRefresh is stopped and the device buttons are enabled.
        /// </summary>
        private void CancelLogin()
        {
            isCancelled = true;
            globalMod.gIsOffline = true;
            mainForm.btnConConnect.Text = "Connect";

            if (loginThread != null)
            {
                if (globalMod.gCommPort != null)
                {
                    try
                    {
                        globalMod.gCommPort.Close();
                    }
                    catch
                    {
                    }
                }

                if (globalMod.gGasMeter != null)
                {
                    try
                    {
                        globalMod.gGasMeter.Close();
                    }
                    catch
                    {
                    }
                }

                try
                {
                    loginThread.Abort();
                }
                catch
                {
                }
            }

            // The Marquee style set when connecting goes back to Blocks.
            mainForm.pbConStatus.Style = ProgressBarStyle.Blocks;
            DisplayStatusMsg("Not connected");
            isConnecting = false;

            mainForm.tmrConRefresh.Enabled = false;

            mainForm.btnConGas.Enabled = true;
            mainForm.btnConSmoke.Enabled = true;

        }

        /// <summary>
        /// Runs on loginThread. On success isConnected is set before isConnecting is cleared, so
        /// tmrRefresh_Tick never sees both false after a good connection. On failure only
        /// isConnecting goes false, which the tick treats as failure and answers with CancelLogin.
        /// </summary>
        private void LoginThreadProcess()
        {
            isConnecting = true;

            // The combo flag tells EstablishConnection to open both devices; isCancelled is passed
            // as its value at this moment.
            bool foundDevice = globalMod.EstablishConnection(settings, isCancelled, settings.isCombo);

            if (foundDevice)
            {
                isConnected = true;
                // Overwrites the "00000" placeholder stored at connect time, so saveConSettings
                // below persists the real serial.
                settings.serialNo = globalMod.gGasMeter.DeviceSerialNo;

                // Any region other than REGION_UK shows a message and ends the application.
                if (globalMod.gGasMeter.ReqInfoRegionCode() != REGION_CODE.REGION_UK)
                {
                    Misc.MsgBox("This software supports UK AutoGas only.", MsgBoxStyle.Exclamation);
                    Application.Exit();
                }

                // Connection settings are saved only after a successful connection.
                settings.saveConSettings();
            }
            isConnecting = false;
        }

        /// <summary>
        /// One button for Connect, Cancel and Disconnect, told apart by isConnecting and
        /// IsDeviceConnected. A new attempt copies the controls into settings, checks them, saves
        /// them, prepares WiFi, and then starts loginThread and tmrRefresh. Every check that fails
        /// before SaveSettings returns with nothing stored; most failures in the WiFi steps after
        /// it reset the page with CancelLogin.
        /// </summary>
        public void btnConConnect_Click(object sender, EventArgs e)
        {
            // connectionType2 starts as UNKNOWN on every press; below it is set only for combo or
            // Both.
            settings.connectionType2 = Channels.UNKNOWN;

            // The device comes from the highlighted button, and combo counts as the gas analyser;
            // if no button is highlighted these values stay as they were.
            if (mainForm.btnConGas.BackColor == System.Drawing.Color.LightGreen)
            {
                testDevice = MeterType.mtGasAnalyser;
                settings.isGasAnalyser = true;
                settings.isCombo = false;
            }
            else if (mainForm.btnConSmoke.BackColor == System.Drawing.Color.LightGreen)
            {
                testDevice = MeterType.mtSmokeMeter;
                settings.isGasAnalyser = false;
                settings.isCombo = false;
            }
            else if (mainForm.btnConCombo.BackColor == System.Drawing.Color.LightGreen)
            {
                testDevice = MeterType.mtGasAnalyser;
                settings.isGasAnalyser = true;
                settings.isCombo = true;
            }

            // A press during an attempt acts as Cancel.
            if (isConnecting == true)
            {
                globalMod.gIsOffline = true;
                CancelLogin();
                return;
            }

            if (mainForm != null)
            {
                // This local globalMod is taken from the main form, while this.globalMod, the
                // field set in the constructor, is used for the OBD check and request.
                CGlobal globalMod = mainForm.getGlobalModule();
                if ((globalMod != null) && globalMod.IsDeviceConnected())
                {

                    DisplayStatusMsg("Disconnecting...");
                    mainForm.btnConConnect.Visible = false;
                    // When an OBD link exists and a gas analyser is involved, the meter is asked
                    // to drop the link before the disconnect.
                    if (this.globalMod.obdCon != null)
                    {
                        if ((settings.isCombo == true) || (settings.isGasAnalyser))
                        {
                            this.globalMod.gGasMeter.ReqObd2Connection(false);
                        }
                    }
                    globalMod.Disconnect();
                    globalMod.gIsOffline = true;

                    wifi = new Wifi();
                    // The PC leaves the WiFi network only in WPA2 mode and only if it is currently
                    // connected; in router mode the network stays joined.
                    if (((settings.isCombo == false) && (settings.connectionType == Channels.chWiFi)) || ((settings.isCombo == true) && ((settings.connectionType == Channels.chWiFi) || (settings.connectionType2 == Channels.chWiFi))))
                    {
                        if ((settings.wifimode == WiFiModes.wifiWPA2) && (wifi.ConnectionStatus == WifiStatus.Connected))
                        {
                            wifi.Disconnect();
                        }
                    }
                    // One-second pause on the UI thread with the button hidden, before the page
                    // returns to Idle.
                    Thread.Sleep(1000);
                    mainForm.btnConConnect.Visible = true;

                    mainForm.btnConConnect.Text = "Connect";
                    mainForm.btnConOffline.Visible = true;
                    DisplayStatusMsg("Idle");

                    return;
                }
            }


            globalMod.gIsOffline = false;
            enableExit = true;

            // The link radio sets connectionType, and also connectionType2 for combo. With
            // rbConWiFi unchecked the RS232 values are written, and the Both block below then
            // moves one side to WiFi.
            if (mainForm.rbConWiFi.Checked)
            {
                settings.connectionType = Channels.chWiFi;
                if (settings.isCombo)
                {
                    settings.connectionType2 = Channels.chWiFi;
                }
            }
            else
            {
                settings.connectionType = Channels.chRS232;
                if (settings.isCombo)
                {
                    settings.connectionType2 = Channels.chRS232;
                }
            }

            // The gas analyser or combo stores cbConRS232 in rs232Port and, for combo,
            // cbConRS232_2 in rs232Port2; the smoke meter stores cbConRS232 in rs232Port2. Under
            // Both the single selector goes to whichever device cbConDevice puts on serial.
            if (mainForm.rbConWiFi.Checked == false)
            {
                if (settings.isGasAnalyser == true)
                {

                    if (mainForm.rbConBoth.Checked)
                    {
                        if (mainForm.cbConDevice.SelectedIndex == 0)
                        {
                            settings.rs232Port = (string)mainForm.cbConRS232.SelectedItem;
                        }
                        else
                        {
                            settings.rs232Port2 = (string)mainForm.cbConRS232.SelectedItem;
                        }
                    }
                    else
                    {
                        settings.rs232Port = (string)mainForm.cbConRS232.SelectedItem;
                        if (settings.isCombo == true)
                        {
                            settings.rs232Port2 = (string)mainForm.cbConRS232_2.SelectedItem;
                        }
                    }
                }
                else
                {
                    settings.rs232Port2 = (string)mainForm.cbConRS232.SelectedItem;
                }

            }

            // Baud index 2 gives 115200, index 1 gives 19200, and anything else, including -1,
            // gives 9600.
            if (mainForm.rbConBoth.Checked == false)
            {
                if (mainForm.cbConRS232Baud.SelectedIndex == 2)
                {
                    settings.comPortBaudrate = 115200;
                }
                else if (mainForm.cbConRS232Baud.SelectedIndex == 1)
                {
                    settings.comPortBaudrate = 19200;
                }
                else
                {
                    settings.comPortBaudrate = 9600;
                }
            }
            else
            {
                if (mainForm.cbConDevice.SelectedIndex == 0)
                {
                    settings.connectionType2 = Channels.chWiFi;
                    if (mainForm.cbConWiFiMode.SelectedIndex == 0)
                    {
                        settings.ipaddrsmoke = "10.10.10.10";
                    }
                }
                else
                {
                    settings.connectionType = Channels.chWiFi;
                    if (mainForm.cbConWiFiMode.SelectedIndex == 0)
                    {
                        settings.ipaddr = "10.10.10.10";
                    }
                }
                settings.comPortBaudrate = 115200;
                settings.tcpsocket = "3017";
                settings.isGasAnalyser = true;
            }

            // Two serial devices cannot share a port; the ports are compared by shown text, so
            // "COM3" on both sides is refused.
            if ((settings.connectionType == Channels.chRS232) && (settings.isCombo == true) && (mainForm.rbConBoth.Checked == false))
            {
                if (mainForm.cbConRS232.Text == mainForm.cbConRS232_2.Text)
                {
                    Misc.MsgBox("Selected comports cannot be identical.", MsgBoxStyle.Exclamation);
                    return;
                }
            }

            // WiFi needs a chosen network. Router mode also needs all four octets of the first
            // address, and of the second when combo is not split by Both.
            if (settings.connectionType == Channels.chWiFi)
            {
                if (mainForm.cbConNetName.SelectedIndex == -1)
                {
                    Misc.MsgBox("Please select a valid network name.", MsgBoxStyle.Exclamation);
                    mainForm.cbConNetName.Focus();
                    return;
                }
                
                if (mainForm.cbConWiFiMode.SelectedIndex == 1)
                {
                    if (mainForm.IPAddr1.Text == "" || mainForm.IPAddr2.Text == "" || mainForm.IPAddr3.Text == "" || mainForm.IPAddr4.Text == "")
                    {
                        Misc.MsgBox("Please enter a valid IP address to connect to the device.", MsgBoxStyle.Exclamation);
                        return;
                    }

                    if (settings.isCombo == true)
                    {
                        if (mainForm.rbConBoth.Checked == false)
                        {
                            if (mainForm.IPAddr2_1.Text == "" || mainForm.IPAddr2_2.Text == "" || mainForm.IPAddr2_3.Text == "" || mainForm.IPAddr2_4.Text == "")
                            {
                                Misc.MsgBox("Please enter a valid IP address to connect to the device.", MsgBoxStyle.Exclamation);
                                return;
                            }
                        }
                    }
                }
            }

            // Under Both the WiFi network must belong to the device that is not on serial. With
            // the gas analyser on serial (index 0), a name containing "autogas" in any case is
            // refused; with index 1, one containing "autosmoke".
            if (mainForm.rbConBoth.Checked) 
            { 
                if (mainForm.cbConDevice.SelectedIndex == 0)
                {
                    if (mainForm.cbConNetName.Text.ToLower().Contains("autogas") )
                    {
                        Misc.MsgBox("Cannot connect to two gas analysers at once", MsgBoxStyle.Exclamation);
                        return;
                    }
                }
                else if (mainForm.cbConDevice.SelectedIndex == 1)
                {
                    if (mainForm.cbConNetName.Text.ToLower().Contains("autosmoke"))
                    {
                        Misc.MsgBox("Cannot connect to two smoke meters at once", MsgBoxStyle.Exclamation);
                        return;
                    }
                }

            } 

            // The mode index sets wifimode. The TCP port is "3017" for combo or the gas analyser
            // and "3016" for the smoke meter, the same in both modes.
            if (mainForm.cbConWiFiMode.SelectedIndex == 0)
            {
                settings.wifimode = WiFiModes.wifiWPA2;
                if (settings.isCombo == true)
                {
                    settings.tcpsocket = "3017";
                }
                else if (testDevice == MeterType.mtGasAnalyser)
                {
                    settings.tcpsocket = "3017";
                }
                else
                {
                    settings.tcpsocket = "3016";
                }
            }
            else
            {
                settings.wifimode = WiFiModes.wifiAd;
                if (settings.isCombo == true)
                {
                    settings.tcpsocket = "3017";
                }
                else if (testDevice == MeterType.mtGasAnalyser)
                {
                    settings.tcpsocket = "3017";
                }
                else
                {
                    settings.tcpsocket = "3016";
                }
            }
            // ssidgas always leaves this point as a string, which the Trim calls below rely on.
            if(mainForm.cbConNetName.SelectedItem!=null) settings.ssidgas = mainForm.cbConNetName.SelectedItem.ToString();
            else settings.ssidgas = "";
            
            if (settings.isCombo == true && mainForm.rbConBoth.Checked == false)
            {
                settings.ipaddr = mainForm.IPAddr1.Text + "." + mainForm.IPAddr2.Text + "." + mainForm.IPAddr3.Text + "." + mainForm.IPAddr4.Text;
                settings.ipaddrsmoke = mainForm.IPAddr2_1.Text + "." + mainForm.IPAddr2_2.Text + "." + mainForm.IPAddr2_3.Text + "." + mainForm.IPAddr2_4.Text;

            }
            else if (mainForm.rbConBoth.Checked)
            {
                if (mainForm.cbConDevice.SelectedIndex == 0)
                {
                    settings.rs232Port = (string)mainForm.cbConRS232.SelectedItem;
                    settings.ipaddrsmoke = mainForm.IPAddr1.Text + "." + mainForm.IPAddr2.Text + "." + mainForm.IPAddr3.Text + "." + mainForm.IPAddr4.Text;
                }
                else
                {
                    settings.rs232Port2 = (string)mainForm.cbConRS232.SelectedItem;
                    settings.ipaddr = mainForm.IPAddr1.Text + "." + mainForm.IPAddr2.Text + "." + mainForm.IPAddr3.Text + "." + mainForm.IPAddr4.Text;
                }
            }
            else
            {
                if (settings.isGasAnalyser == true)
                {
                    settings.ipaddr = mainForm.IPAddr1.Text + "." + mainForm.IPAddr2.Text + "." + mainForm.IPAddr3.Text + "." + mainForm.IPAddr4.Text;
                }
                else
                {

                    settings.ipaddrsmoke = mainForm.IPAddr1.Text + "." + mainForm.IPAddr2.Text + "." + mainForm.IPAddr3.Text + "." + mainForm.IPAddr4.Text;
                }
            }
            

            // Four empty boxes join to "...", which falls back to 10.10.10.10.
            if (settings.ipaddr == "...")
            {
                settings.ipaddr = "10.10.10.10";
            }

            if (settings.ipaddrsmoke == "...")
            {
                settings.ipaddrsmoke = "10.10.10.10";
            }

            // Guest credentials are written along with everything else before the save.
            settings.userName = "GUEST";
            settings.password = "guest";
            settings.serialNo = "00000";

            // Everything gathered above is stored here, before any network or device step can
            // fail.
            settings.SaveSettings();

            DisplayStatusMsg("Connecting...");
            mainForm.pbConStatus.Style = ProgressBarStyle.Marquee;
            // isConnecting is set before the worker starts, so the first tmrRefresh tick, 100 ms
            // later, keeps waiting instead of treating the attempt as ended.
            isCancelled = false;
            isConnecting = true;
            isConnected = false;
            mainForm.btnConConnect.Text = "Cancel";

            mainForm.tmrConRefresh.Enabled = true;

            mainForm.btnConGas.Enabled = true;
            mainForm.btnConSmoke.Enabled = true;


            //Checks whether the selected network is currently connectable for which it should be truly available and connected
            //AutoGas/AutoSmoke name without connection will not be tolerated for a connection establishment
            if (settings.connectionType == Channels.chWiFi && mainForm.cbConWiFiMode.SelectedIndex == 1 && Config.IsSimulator() == false)
            {
                // In router mode the network is looked up by exact name and the first match is
                // taken. No join is tried: an absent or unjoined network shows a message and
                // resets through CancelLogin. The check is skipped in simulator mode.
                Wifi wifi = new Wifi();
                string selectedNetwork = null;
                selectedNetwork = settings.ssidgas;

                if (string.IsNullOrEmpty(selectedNetwork.Trim()))
                {
                    Misc.MsgBox("No network selected for connection", MsgBoxStyle.Exclamation);
                    return;
                }

                IEnumerable<AccessPoint> accessPoints;
                try
                {
                    accessPoints = wifi.GetAccessPoints();
                }
                catch (Exception)
                {
                    Misc.MsgBox("Your computer is not connected to WiFi. Please turn WiFi on and try again.");
                    globalMod.gIsOffline = true;
                    CancelLogin();
                    return;
                }
                var ap = accessPoints.Where(x => x.Name == selectedNetwork).FirstOrDefault();

                if (ap != null)
                {

                    if (ap.IsConnected == false)
                    {
                        Misc.MsgBox("Please connect to the chosen WiFi network first.", MsgBoxStyle.Exclamation);

                        globalMod.gIsOffline = true;
                        CancelLogin();
                        return;
                    }
                    
                }
                else
                {
                    Misc.MsgBox("The particular WiFi network is not available.", MsgBoxStyle.Exclamation);

                    globalMod.gIsOffline = true;
                    CancelLogin();
                    return;
                }
            }
            else
            {
                //If the selected network is not connectable, this process would help connect the selected network automatically

                if ((settings.connectionType == Channels.chWiFi || settings.connectionType2 == Channels.chWiFi) && mainForm.cbConWiFiMode.SelectedIndex == 0 && Config.IsSimulator() == false)
                {
                    // In mode index 0 the PC joins the device's own network here when either side
                    // is on WiFi. The gas analyser's password is used when testDevice is the gas
                    // analyser on the first link; otherwise the smoke meter's, including when only
                    // connectionType2 is WiFi under Both.
                    Wifi wifi = new Wifi();
                    string selectedNetwork = null;
                    selectedNetwork = settings.ssidgas;

                    if (string.IsNullOrEmpty(selectedNetwork.Trim()))
                    {
                        Misc.MsgBox("No network selected for connection", MsgBoxStyle.Exclamation);
                        return;
                    }

                    IEnumerable<AccessPoint> accessPoints;
                    try
                    {
                        accessPoints = wifi.GetAccessPoints();
                    }
                    catch (Exception)
                    {
                        Misc.MsgBox("Your computer is not connected to WiFi. Please turn WiFi on and try again.");
                        globalMod.gIsOffline = true;
                        CancelLogin();
                        return;
                    }
                    // Exact name match; the first access point with that name is used.
                    var ap = accessPoints.Where(x => x.Name == selectedNetwork).FirstOrDefault();

                    if (ap != null)
                    {
                        var authRequest = new AuthRequest(ap);
                        if (settings.connectionType == Channels.chWiFi)
                        {
                            if (testDevice == MeterType.mtGasAnalyser)
                            {
                                authRequest.Password = "GAS_ANALYSER_WIFI_PASSWORD";
                            }
                            else
                            {
                                authRequest.Password = "SMOKE_METER_WIFI_PASSWORD";
                            }
                        }
                        else if (settings.connectionType2 == Channels.chWiFi)
                        {
                            authRequest.Password = "SMOKE_METER_WIFI_PASSWORD";
                        }

                        // A false result from Connect shows a message and resets the page through
                        // CancelLogin.
                        bool isSuccess = ap.Connect(authRequest, true);
                        if (!isSuccess)
                        {
                            Misc.MsgBox("Connecting to the network " + selectedNetwork + " - is not Successful. Please make sure the test device is available to connect and try again!", MsgBoxStyle.Exclamation);


                            globalMod.gIsOffline = true;
                            CancelLogin();
                            return;

                        }
                    }
                    else
                    {
                        Misc.MsgBox("The particular device is not available. Please check the network name and whether WiFi is enabled in the device.", MsgBoxStyle.Exclamation);

                        globalMod.gIsOffline = true;
                        CancelLogin();
                        return;
                    }
                }
            }

            // Creating and starting the thread are wrapped separately, so a failure shows a
            // message; the poll timer then starts either way.
            try
            {
                loginThread = new Thread(LoginThreadProcess);


            }
            catch
            {
                Misc.MsgBox("Error establishing connection thread.", MsgBoxStyle.Critical);
            }
            try
            {
                loginThread.Start();


            }
            catch
            {
                Misc.MsgBox("Error starting connection thread.", MsgBoxStyle.Critical);
            }

            // From here tmrRefresh_Tick decides, every 100 ms, whether the attempt succeeded,
            // failed or is still running.
            tmrRefresh.Enabled = true;
            tmrRefresh.Start();
        }

        /// <summary>
        /// Rejoins the device network and restarts the login worker without going through
        /// btnConConnect_Click. It acts only in mode index 0 with a stored SSID, and the password
        /// follows testDevice. Unlike the connect path it leaves the status text and the Connect
        /// caption unchanged. Any exception outside the inner scan try, such as a null ssidgas
        /// reaching Trim, is written to the console.
        /// </summary>
        public void Reconnect()
        {
            try
            {
                
                if (mainForm.cbConWiFiMode.SelectedIndex != 0)
                {
                    return;
                }
                Wifi wifi = new Wifi();
                string selectedNetwork = null;
                selectedNetwork = settings.ssidgas;

                // An empty or blank stored SSID returns silently, without a message or a reset.
                if (string.IsNullOrEmpty(selectedNetwork.Trim()))
                {
                    return;
                }

                IEnumerable<AccessPoint> accessPoints;
                try
                {
                    accessPoints = wifi.GetAccessPoints();
                }
                catch (Exception)
                {
                    Misc.MsgBox("Your computer is not connected to WiFi. Please turn WiFi on and try again.");
                    globalMod.gIsOffline = true;
                    CancelLogin();
                    return;
                }
                // Exact name match; the first access point with that name is used.
                var ap = accessPoints.Where(x => x.Name == selectedNetwork).FirstOrDefault();

                if (ap != null)
                {
                    var authRequest = new AuthRequest(ap);
                    if (testDevice == MeterType.mtGasAnalyser)
                    {
                        authRequest.Password = "GAS_ANALYSER_WIFI_PASSWORD";
                    }
                    else
                    {
                        authRequest.Password = "SMOKE_METER_WIFI_PASSWORD";
                    }

                    bool isSuccess = ap.Connect(authRequest, true);

                    if (!isSuccess)
                    {
                        Misc.MsgBox("Connecting to the network " + selectedNetwork + " - is not Successful. Please make sure the test device is available to connect and try again!", MsgBoxStyle.Exclamation);

                        globalMod.gIsOffline = true;
                        CancelLogin();
                        return;

                    }
                    
                }
                else
                {
                    Misc.MsgBox("The particular device is not available. Please check the network name and whether WiFi is enabled in the device.", MsgBoxStyle.Exclamation);

                    globalMod.gIsOffline = true;
                    CancelLogin();
                    return;
                }

                // The flags are set before the worker starts, as in btnConConnect_Click, so the
                // first tick waits.
                globalMod.gIsOffline = false;
                isConnected = false;
                isConnecting = true;

                try
                {
                    loginThread = new Thread(LoginThreadProcess);


                }
                catch
                {
                    Misc.MsgBox("Error establishing connection thread.", MsgBoxStyle.Critical);
                }
                try
                {
                    loginThread.Start();


                }
                catch
                {
                    Misc.MsgBox("Error starting connection thread.", MsgBoxStyle.Critical);
                }

                tmrRefresh.Enabled = true;
                tmrRefresh.Start();

            }
            catch(Exception ex)
            {
                Console.WriteLine(ex);
            }

        }

        #endregion

        /// <summary>
        /// Polls the worker's flags on the UI thread. The timer is disabled first so that a slow
        /// tick, such as one that shows the activation prompt, cannot run again before it finishes.
        /// Success leads to ExitForm, isConnecting false without success means the attempt ended
        /// and CancelLogin resets the page, and otherwise the timer is re-enabled to look again.
        /// </summary>
        private void tmrRefresh_Tick(object sender, EventArgs e)
        {
            tmrRefresh.Enabled = false;

            if (isConnected)
            {
                if (isCheckLicense == true)
                {

                    // With licence checking on, an unregistered serial gets an activation prompt.
                    // If it is still unregistered afterwards, the device is disconnected and both
                    // flags are cleared, but ExitForm below still runs.
                    if (Licensing.IsDeviceRegistered(globalMod.gGasMeter.DeviceSerialNo) == false)
                    {
                        globalMod.PromptDeviceActivation(globalMod.gGasMeter.DeviceSerialNo);
                        if (Licensing.IsDeviceRegistered(globalMod.gGasMeter.DeviceSerialNo) == false)
                        {
                            globalMod.Disconnect();
                            isConnected = false;
                            isConnecting = false;
                        }
                    }
                }
                
                ExitForm();
            }
            else if (!isConnecting)
            {
                CancelLogin();
            }
            else
            {
                tmrRefresh.Enabled = true;
            }
        }

        /// <summary>
        /// Stops the poll timer before showing the home view so that no tick runs after the page is
        /// left; the worker thread is not touched.
        /// </summary>
        private void ExitForm()
        {
            if (tmrRefresh != null)
            {
                tmrRefresh.Stop();
            }

            if (mainForm != null)
            {
                mainForm.UIShowHome();
            }

        }
        #endregion
    }
}
