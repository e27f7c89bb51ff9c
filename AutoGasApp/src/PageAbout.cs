using AutoGasLib;
using Microsoft.VisualBasic;
using System;
using System.Windows.Forms;

namespace AutoGasApp
{
    public class PageAbout : MainPage
    {
        private TabPage tabPage;
        private frmMainNew mainForm;
        private string title;
        /// <summary>
        /// Assigned only in onPageInit; until then promptAddLicence silently does nothing.
        /// </summary>
        private CGlobal globalMod;

        /// <summary>
        /// Each constructed instance adds its own handlers to the shared form controls, so a second
        /// instance would make one click run the prompt twice.
        /// </summary>
        public PageAbout(string title, frmMainNew main, TabPage tabPage)
        {
            this.title = title;
            this.tabPage = tabPage;
            this.mainForm = main;

            main.menuLicenseAdd.Click += new EventHandler(this.menuLicenseAdd_Click);
            main.lnkAbtWebsite.LinkClicked += new LinkLabelLinkClickedEventHandler(this.linkMelveZo_LinkClicked);
            main.btnAbtAddLic.Click += new EventHandler(this.btnAbtAddLic_Click);
        }

        #region MainPage implementation
         
        public string Title
        {
            get { return this.title; }
            set { this.title = value; }
        }

        public TabPage Page
        {
            get { return this.tabPage; }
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

        public virtual void onPageInit()
        {
            // Every sidebar option is turned off while this page is active.
            mainForm.UISetupSideBar(false, false, false, false, false, false, false, false, false);
            globalMod = mainForm.getGlobalModule();

            // On UK builds the licence group and add-licence button are hidden, leaving the menu
            // item as the only route to the activation prompt.
            if (Config.IsBuildUK())
            {
                mainForm.groupBox5.Visible = false;
                mainForm.btnAbtAddLic.Visible = false;
            }
            
            // Stays empty when the build is neither AU nor UK, so no suffix is added; an AU build
            // appends " (AU)" to the version text.
            string model = "";
            if( Config.IsBuildAU())
            {
                model = "AU";
            }
            else if (Config.IsBuildUK())
            {
                model = "UK";
            }
            mainForm.lAbtTitle.Text = Config.GetApplicationName();
            mainForm.lAbtModel.Text = "AutoGas \\ AutoSmoke";
            mainForm.lAbtVersion.Text = "Version 2.00.18";
            if (model.Length > 0)
            {
                mainForm.lAbtVersion.Text += " (" + model + ")";
            }
            
            mainForm.lAbtBuildDate.Text = "Build: 21 Oct 2024";

            int cyear = 2015;
            if (DateTime.Now.Year > cyear)
            {
                cyear = DateTime.Now.Year;
            }
            mainForm.lAbtCopyright.Text = "Copyright © " + cyear + " Contoso Instruments.\nAll rights reserved.";
            // The checksum is computed over the same text as the build label and shown as four
            // uppercase hex digits.
            mainForm.lAbtCrc.Text = "CRC16: " + Config.CalcCrc16("21 Oct 2024").ToString("X4");

            // Cleared first so that re-running this method after an activation does not duplicate
            // rows.
            mainForm.lvAbtDevices.Items.Clear();

            LicenseItems licItems = Licensing.GetRegisteredDevices();
            if( licItems.items != null )
            {
                // Iterates up to count rather than the array length, so count must not exceed the
                // array size.
                for( int x=0; x<licItems.count; x++ )
                {
                    System.Windows.Forms.ListViewItem item = new System.Windows.Forms.ListViewItem(licItems.items[x].serialNo.ToString());

                    Licensing lic = Licensing.FromActivationCode(licItems.items[x].activationCode);
                    string name = licItems.items[x].activationCode;
                    // Expiring licences get year and month appended without zero padding, e.g.
                    // March 2025 shows as "(2025-3)".
                    if (lic.CanExpire)
                    {
                        name += " (" + lic.Expiry.Year + "-" + lic.Expiry.Month + ")";
                    }

                    item.SubItems.Add(name);

                    mainForm.lvAbtDevices.Items.Add(item);
                }
            }
        }

        public virtual void onPageShow()
        { }

        public virtual bool onPageClose(bool forceClose)
        {
            return true;
        }

        public virtual void onPageResize()
        {
            if (mainForm == null)
            {
                return;
            }

            Panel panAbtMain = mainForm.panAbtMain;
            // Integer division centres the panel; a tab 801 wide with a 400-wide panel gives Left
            // = 400 - 200 = 200.
            panAbtMain.Left = tabPage.Width / 2 - panAbtMain.Width / 2;
            panAbtMain.Top = tabPage.Height / 2 - panAbtMain.Height / 2;
        }
        
        // Navigation buttons
        public virtual void onButtonNext()
        {
            return;
        }

        public virtual void onButtonPrev()
        {
            return;
        }

        public virtual void onButtonCancel()
        {
            return;
        }

        public virtual void onButtonHome()
        {
            return;
        }

        public virtual void onButtonPrint()
        {
            return;
        }

        public virtual void onButtonPageSetup()
        {
            return;
        }

        public virtual void onButtonReports()
        {
            return;
        }

        public virtual void onButtonMTSSub()
        {
            return;
        }

        public virtual void onButtonMTSPub()
        {
            return;
        }

        public virtual void onButtonEngineSpeed()
        {
            return;
        }
        #endregion

        private void menuLicenseAdd_Click(object sender, EventArgs e)
        {
            promptAddLicence();
        }

        private void promptAddLicence()
        {
            if (this.globalMod != null)
            {
                this.globalMod.PromptDeviceActivation("0");
                // Rebuilds the labels and device list so a newly activated licence appears
                // straight away.
                this.onPageInit();
            }
        }

        private void linkMelveZo_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            try
            {
                // Opening a URL this way hands it to the default browser; any failure falls
                // through to the message box.
                System.Diagnostics.Process.Start("http://www.contoso.example/");
            }
            catch
            {
                Misc.MsgBox("Cannot launch url: \r\nhttp://www.contoso.example/", MsgBoxStyle.Exclamation);
            }
        }

        private void btnAbtAddLic_Click(object sender, EventArgs e)
        {
            promptAddLicence();
        }
    }
}
