/*
 * Runs the reports index tab, which lists test records read from the main form's CGasDB in a
 * ListView and can filter them by registration, customer and date range. The constructor wires the
 * main form's index buttons and list events to this page, and most of them end in
 * DisplayReportsIndexPage. That method decides whether LoadTestIndexList must rebuild the list by
 * reading every record from 1 to TotalRecords. The record number is stored as each item's text,
 * and opening a report later reads it back. Export, import and synchronise hand off to the main
 * form or to a modal frmSynchronise and then refresh the list.
 */
using System;
using System.Windows.Forms;
using AutoGasLib;
using GasLibVb;
using InTheHand.Net;
using InTheHand.Net.Bluetooth;
using InTheHand.Net.Sockets;
using System.IO.Ports;
using Microsoft.VisualBasic;
using System.Drawing.Printing;
using System.Drawing.Imaging;

namespace AutoGasApp
{
	public class PageIndex : MainPage
	{
		private TabPage tabPage;
		private frmMainNew mainForm;
		private string title;

		public PageIndex(string title, frmMainNew main, TabPage tabPage)
		{
			this.title = title;
			this.tabPage = tabPage;
			this.mainForm = main;
			// Each PageIndex built over the same form adds another set of these handlers, so one
			// click would then run once per instance.
			main.btnIdxFilter.Click += btnIdxFilter_Click;
			main.btnIdxClear.Click += btnIdxClear_Click;
			main.btnIdxShowReport.Click += btnIdxShowReport_Click;
			main.btnIdxExportReport.Click += btnIdxExportReport_Click;
			main.btnIdxImportReport.Click += btnIdxImportReport_Click;
			main.btnIdxRefresh.Click += btnIdxRefresh_Click;
			main.btnIdxSynchronise.Click += btnIdxSynchronise_Click;
			main.btnIdxClose.Click += btnIdxClose_Click;
			main.lvIdxReports.MouseDoubleClick += lvIdxReports_MouseDoubleClick;
			main.lvIdxReports.SelectedIndexChanged += lvIdxReports_SelectedIndexChanged;
		}

		private void lvIdxReports_SelectedIndexChanged(object sender, EventArgs e)
		{
			EnableDisableReportButton();
		}

		private void lvIdxReports_MouseDoubleClick(object sender, MouseEventArgs e)
		{
			EnableDisableReportButton();
			// A double-click updates the button state and then opens the report for the selected
			// item in one step.
			DisplaySelectedReport();
		}

		private void btnIdxClose_Click(object sender, EventArgs e)
		{
			if (mainForm != null)
				mainForm.closeActivePage();
		}

		private void btnIdxSynchronise_Click(object sender, EventArgs e)
		{
			SynchroniseAllTests();
			// Passing false clears the filters, and the list reloads only if it now holds fewer
			// items than the database has records.
			DisplayReportsIndexPage(false);
		}

		private void btnIdxShowReport_Click(object sender, EventArgs e)
		{
			DisplaySelectedReport();
		}

		private void btnIdxExportReport_Click(object sender, EventArgs e)
		{
			if (MessageBox.Show("Warning: Exporting your test data will remove all tests in the current database.\r\n\r\n" +
			                "This can be reversed by importing the database after it is exported.", "Confirm Export",
			                MessageBoxButtons.OKCancel, MessageBoxIcon.Warning) == DialogResult.OK)
			{
				mainForm.ExportDB();
				// Passing true forces a reload even when the list already has at least as many
				// items as the database, for example after an export has left fewer records.
				DisplayReportsIndexPage(true);
			}
		}

		private void btnIdxImportReport_Click(object sender, EventArgs e)
		{
			if (MessageBox.Show("Warning: Importing a database will replace your current test data.\r\n\r\n" +
			                "This cannot be reversed.\r\n\r\nExport your data before importing if you would like a backup.", "Confirm Import",
			                MessageBoxButtons.OKCancel, MessageBoxIcon.Warning) == DialogResult.OK)
			{
				mainForm.ImportDB();
				DisplayReportsIndexPage(true);
			}
		}

		private void btnIdxRefresh_Click(object sender, EventArgs e)
		{
			DisplayReportsIndexPage(true);
		}

		private void btnIdxClear_Click(object sender, EventArgs e)
		{
			if (mainForm == null)
				return;

			mainForm.txtIdxFilterRego.Text = "";
			mainForm.txtIdxFilterCustomer.Text = "";
			// Clearing sets the widest default range, ten years back to now, and then reloads with
			// filtering on.
			mainForm.dateIdxFilterFrom.Value = DateTime.Now.AddYears(-10);
			mainForm.dateIdxFilterTo.Value = DateTime.Now;
			DisplayReportsIndexPage(true);
		}

		private void btnIdxFilter_Click(object sender, EventArgs e)
		{
			DisplayReportsIndexPage(true);
		}

		public string Title { 
		    get {
		        return title;
            }
            set {
		        this.title = value;
            }
		}
		public TabPage Page {
		    get {
		        return tabPage;
            }
            set {
		        this.tabPage = value;
            }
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
			return;
		}

		public virtual void onPageShow()
		{
			// Showing the page always resets the filters through the unfiltered path.
			DisplayReportsIndexPage(false);
			if (mainForm != null)
				mainForm.UISetupSideBar(false, false, false, false, false, false, false, false, false);
		}

		public virtual bool onPageClose(bool forceClose)
		{
			return true;
		}

		public virtual void onPageResize()
		{
			if (mainForm == null)
				return;

			Panel panMain, panFilter, panBottom;
			ListView list;
			// The list sits between the filter and bottom panels with a 10-pixel margin: on an
			// 800x600 tab with a 100-high filter panel and a 50-high bottom panel, the list is at
			// Top 110 with Height 430 and Width 780, and the bottom panel gets Top 550, ending at
			// 600.
			int margin = 10;

			panMain = mainForm.panIdxMain;
			panFilter = mainForm.panIdxFilter;
			panBottom = mainForm.panIdxBottom;

			panMain.Left = 0;
			panMain.Top = 0;
			panMain.Width = tabPage.Width;
			panMain.Height = tabPage.Height;

			panFilter.Left = 0;
			panFilter.Top = 0;
			panFilter.Width = tabPage.Width;

			list = mainForm.lvIdxReports;
			list.Left = margin;
			list.Top = panFilter.Top + panFilter.Height + margin;
			list.Height = tabPage.Height - list.Top - panBottom.Height - margin;
			list.Width = tabPage.Width - (margin * 2);

			panBottom.Left = 0;
			panBottom.Top = list.Top + list.Height + margin;
			panBottom.Width = tabPage.Width;
		}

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

        public void DisplayReportsIndexPage(bool IsFilteredView)
        {
            frmMainNew frm = this.mainForm;
            CGasDB gasDB = frm.getDatabase();
            if (gasDB == null)
                return;
            if (gasDB.IsDatabaseConnected == false)
                return;

            frm.setStatus("Loading...");

            // An unfiltered view writes the default filter values back so the filter controls
            // match what is listed.
            if (IsFilteredView == false)
            {
                frm.txtIdxFilterRego.Text = "";
                frm.txtIdxFilterCustomer.Text = "";
                frm.dateIdxFilterFrom.Value = DateTime.Now.AddYears(-10);
                frm.dateIdxFilterTo.Value = DateTime.Now;
            }

            // The non-short-circuit | evaluates both sides. With 20 items and 25 records the list
            // is rebuilt, with 25 and 25 it is kept unless IsFilteredView is true.
            if ((frm.lvIdxReports.Items.Count < gasDB.TotalRecords) | IsFilteredView)
            {
                this.LoadTestIndexList(IsFilteredView);
            }

            // Strings.Format with "0,0" groups thousands, so 1234 shows as "1,234".
            frm.lblIdxTotalTests.Text = Strings.Format(gasDB.TotalRecords, "0,0");
            frm.lvIdxReports.Focus();
        }

        public void LoadTestIndexList(bool IsFilteredView)
        {
            frmMainNew frm = this.mainForm;
            CGasDB gasDB = frm.getDatabase();
            int totalRecords;
            string filterRego, filterCustomer;
            DateTime filterFrom, filterTo;

            if (gasDB == null)
                return;
            if (gasDB.IsDatabaseConnected == false)
                return;

            totalRecords = gasDB.TotalRecords;
            filterRego = frm.txtIdxFilterRego.Text.Trim().ToUpper();
            filterCustomer = frm.txtIdxFilterCustomer.Text.Trim().ToUpper();
            filterFrom = frm.dateIdxFilterFrom.Value;
            filterTo = frm.dateIdxFilterTo.Value;

            frm.lvIdxReports.Items.Clear();

            // Records are read by 1-based number, and that same number becomes the item's text
            // that DisplaySelectedReport converts back to an id.
            for (int i = 1; i <= totalRecords; i++)
            {
                GasTestType gasTest = new GasTestType();
                // A read result below 1 stops loading at that record and keeps the items added
                // before it.
                if (gasDB.ReadRecord(ref gasTest, i, false) < 1)
                {
                    Misc.DisplayErrorMsg("Error reading test record# " + Strings.Format(i, "0") + "\r\n\r\nTest list loading aborted.");
                    return;
                }

                bool IsDisplayed = true;
                if (IsFilteredView)
                {
                    // Registration must match exactly after trimming and upper-casing, while
                    // customer only needs to contain the filter text case-insensitively, since
                    // InStr returns a 1-based position or 0.
                    if ((filterRego.Length > 0) && (filterRego != gasTest.Vehicle.rego.Trim().ToUpper()))
                    {
                        IsDisplayed = false;
                        continue;
                    }
                    if (filterCustomer.Length > 0)
                    {
                        if (Strings.InStr(gasTest.Vehicle.customer.Name.Trim(), filterCustomer, CompareMethod.Text) < 1)
                        {
                            IsDisplayed = false;
                            continue;
                        }
                    }
                    // The date range applies only when From is earlier than To, and both ends are
                    // inclusive. If From is equal to or later than To, dates are not filtered at
                    // all.
                    if (DateTime.Compare(filterFrom, filterTo) < 0)
                    {
                        if (DateTime.Compare(filterFrom, gasTest.TestDateTime) > 0)
                        {
                            IsDisplayed = false;
                            continue;
                        }
                        if (DateTime.Compare(filterTo, gasTest.TestDateTime) < 0)
                        {
                            IsDisplayed = false;
                            continue;
                        }
                    }
                }
               
                if (IsDisplayed == true)
                {
                    ListViewItem item = new ListViewItem(i.ToString());
                    // Sub-items follow the list columns: method and procedure, customer,
                    // registration, examiner, test time and overall result.
                    item.SubItems.Add(GasTypes.GetTestMethod(gasTest) + ", " + GasTypes.GetProcedureType(gasTest));
                    item.SubItems.Add(gasTest.Vehicle.customer.Name);
                    item.SubItems.Add(gasTest.Vehicle.rego);
                    item.SubItems.Add(gasTest.Examiner.Name);
                    item.SubItems.Add(gasTest.TestDateTime.ToString());
                    item.SubItems.Add(GasTypes.GetResultOverall(gasTest, false));
                    frm.lvIdxReports.Items.Add(item);
                }
            }
        }

        public void EnableDisableReportButton()
        {
            frmMainNew frm = this.mainForm;
            CGlobal gCtrl;
            if (frm == null)
                return;
            gCtrl = frm.getGlobalModule();

            // Show Report is enabled only when the list has items and at least one of them is
            // selected.
            if (frm.lvIdxReports.Items.Count == 0)
            {
                frm.btnIdxShowReport.Enabled = false;
            }
            else if (frm.lvIdxReports.SelectedItems.Count == 0)
            {
                frm.btnIdxShowReport.Enabled = false;
            }
            else
            {
                frm.btnIdxShowReport.Enabled = true;
            }
            // Synchronise is enabled only when the global module exists and reports a connected
            // device.
            if (gCtrl != null && gCtrl.IsDeviceConnected() == true)
            {
                frm.btnIdxSynchronise.Enabled = true;
            }
            else
            {
                frm.btnIdxSynchronise.Enabled = false;
            }
        }

        private void DisplaySelectedReport()
        {
            if (mainForm == null)
                return;
            frmMainNew frm = mainForm;
            ListView list = frm.lvIdxReports;
             
            // Only the first selected item is used. Text that will not convert to an integer
            // returns without opening anything.
            if (list.SelectedItems != null && list.SelectedItems.Count > 0)
            {
                int id;
                try
                {
                    id = Convert.ToInt32(list.SelectedItems[0].Text);
                }
                catch
                {
                    return;
                }
                frm.ShowReport(id, true);
            }
        }

        public void SynchroniseAllTests()
        {
            if (mainForm != null)
            {
                // The dialog gets the global module, its gGasMeter and the database. A form shown
                // with ShowDialog is not disposed when it closes, so it is disposed here.
                frmSynchronise frmSync = new frmSynchronise(this.mainForm.getGlobalModule(), this.mainForm.getGlobalModule().gGasMeter, this.mainForm.getDatabase());
                frmSync.StartPosition = FormStartPosition.CenterParent;
                frmSync.ShowDialog();
                if (frmSync.IsDisposed == false)
                    frmSync.Dispose();
            }
        }
	}
}
