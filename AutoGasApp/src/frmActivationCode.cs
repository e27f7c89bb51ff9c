using System;
using System.Drawing;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using AutoGasLib;

namespace AutoGasApp
{
    /// <summary>
    /// Takes an activation code and checks it with Licensing.FromActivationCode. On its own (the
    /// LicenserCodeGen build) it shows what a code holds. For a device (CGlobal's
    /// PromptDeviceActivation) it stores an accepted code with LicenseRegistry; serial "0" takes
    /// a code for any device. Codes are issued by the maker: nothing here makes one.
    /// </summary>
    public class frmActivationCode : Form
    {
        private string serialNo;

        private Label lblPrompt = new Label();
        private TextBox txtCode = new TextBox();
        private Label lblResult = new Label();
        private Button btnOk = new Button();
        private Button btnCancel = new Button();

        public frmActivationCode() : this(null)
        {
        }

        public frmActivationCode(string serialNo)
        {
            this.serialNo = serialNo;

            Text = "Activation Code";
            ClientSize = new Size(380, 170);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            MinimizeBox = false;

            lblPrompt.SetBounds(12, 12, 356, 36);
            if (serialNo == null)
                lblPrompt.Text = "Enter an activation code to check.";
            else if (serialNo == "0")
                lblPrompt.Text = "Enter the activation code of the device to register.";
            else
                lblPrompt.Text = "Device " + serialNo + " is not registered. Enter its activation code.";
            txtCode.SetBounds(12, 52, 356, 24);
            txtCode.CharacterCasing = CharacterCasing.Upper;
            lblResult.SetBounds(12, 82, 356, 40);
            btnOk.SetBounds(186, 130, 88, 27);
            btnOk.Text = serialNo == null ? "Check" : "OK";
            btnCancel.SetBounds(280, 130, 88, 27);
            btnCancel.Text = serialNo == null ? "Close" : "Cancel";
            btnCancel.DialogResult = DialogResult.Cancel;
            Controls.AddRange(new Control[] { lblPrompt, txtCode, lblResult, btnOk, btnCancel });
            AcceptButton = btnOk;
            CancelButton = btnCancel;

            btnOk.Click += btnOk_Click;
            btnCancel.Click += btnCancel_Click;
        }

        // DialogResult closes the form only when it is shown as a dialog; on its own (the
        // LicenserCodeGen build) it is the main form, which the button closes here.
        private void btnCancel_Click(object sender, EventArgs e)
        {
            Close();
        }

        private void btnOk_Click(object sender, EventArgs e)
        {
            string code = txtCode.Text.Trim();
            Licensing lic = Licensing.FromActivationCode(code);
            if (!lic.IsValid)
            {
                lblResult.Text = "The activation code is not valid.";
                return;
            }

            string expiry = lic.CanExpire ? "expires " + lic.Expiry.ToString("yyyy-MM-dd") : "does not expire";
            lblResult.Text = "Valid " + lic.Type + " code for device " + lic.SerialNo + "; " + expiry + ".";
            if (serialNo == null)
                return;

            int serial;
            if (serialNo != "0" && (!int.TryParse(serialNo.Trim(), out serial) || serial != lic.SerialNo))
            {
                lblResult.Text = "This activation code is for device " + lic.SerialNo + ", not " + serialNo + ".";
                return;
            }
            if (LicenseRegistry.AddDeviceCode(lic.SerialNo, code) != 1)
            {
                Misc.MsgBox("Could not store the activation code.", MsgBoxStyle.Critical);
                return;
            }
            Misc.MsgBox("Device " + lic.SerialNo + " is registered; the licence " + expiry + ".", MsgBoxStyle.Information);
            DialogResult = DialogResult.OK;
            Close();
        }
    }
}
