/*
 * Lays out and backs the home tab of the main form, deriving from MainPage and keeping the page
 * title, its TabPage and the owning frmMainNew set by the constructor. Showing the page passes
 * false for all nine side-bar arguments of the main form. Resizing stretches the icon strip across
 * the bottom of the tab and the device picture above it. Init, close and every button hook do
 * nothing, and closing always returns true.
 */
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
	public class PageHome : MainPage
	{
		private TabPage tabPage;
		private frmMainNew mainForm;
		private string title;

		public PageHome(string title, frmMainNew main, TabPage tabPage)
		{
			this.title = title;
			this.tabPage = tabPage;
			this.mainForm = main;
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
			// mainForm is used here without the null check that onPageResize makes.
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

			PictureBox pbIcons, pbDevice;

			pbIcons = mainForm.pbHomIcons;
			pbIcons.Left = 0;
			pbIcons.Width = tabPage.Width;
			// The icon strip sits 100 pixels above the tab's bottom edge: a 600-high tab with an
			// 80-high strip gives Top = 420.
			pbIcons.Top = tabPage.Height - pbIcons.Height - 100;

			pbDevice = mainForm.pbHomDevice;
			pbDevice.Top = 0;
			pbDevice.Left = 0;
			pbDevice.Width = tabPage.Width;
			// The device picture fills from the top down to one strip height above the icons: with
			// Top 420 and height 80 it gets Height 340, which leaves an 80-pixel gap above the
			// strip.
			pbDevice.Height = pbIcons.Top - pbDevice.Top - pbIcons.Height;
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
	}
}
