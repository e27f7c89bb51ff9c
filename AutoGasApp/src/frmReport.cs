using System;
using System.Drawing;
using System.Text;
using System.Windows.Forms;
using Microsoft.VisualBasic;

using AutoGasLib;
using GasLibVb;

namespace AutoGasApp
{
    /// <summary>
    /// Shows a calibration certificate: kind 1 a gas certificate (GasCalibCert), kind 3 a smoke
    /// certificate (SmokeCalibCert). A certificate handed in is shown as it is; with null it is read
    /// from the connected meter. The page is built by CGasMeter's certificate printers, as on the
    /// report page. ambient is used for a gas certificate that carries no valid ambient reading.
    /// </summary>
    public class frmReport : Form
    {
        private CGlobal globalMod;
        private int kind;
        private object cert;
        private AmbientCondition ambient;

        private WebBrowser wbReport;

        public frmReport(CGlobal globalMod, int kind, object cert, GasSettings settings, AmbientCondition ambient)
        {
            this.globalMod = globalMod;
            this.kind = kind;
            this.cert = cert;
            this.ambient = ambient;
            InitializeComponent();
        }

        /// <summary>
        /// The form closes at once when no certificate can be read or printed, after saying why.
        /// </summary>
        private void frmReport_Load(object sender, EventArgs e)
        {
            StringBuilder sb = new StringBuilder("");
            GasCode code = GasCode.Success;

            if (cert == null)
            {
                if (globalMod == null || !globalMod.IsDeviceConnected())
                {
                    Misc.MsgBox("Gas analyser is not connected. Cannot retrieve the certificate.", MsgBoxStyle.Critical);
                    this.Close();
                    return;
                }
                if (kind == 3)
                {
                    SmokeCalibCert smokeCert = new SmokeCalibCert();
                    code = globalMod.gGasMeter.GetSmokeCalibrationCertificate(ref smokeCert);
                    cert = smokeCert;
                }
                else
                {
                    GasCalibCert gasCert = new GasCalibCert();
                    code = globalMod.gGasMeter.GetGasCalibrationCertificate(ref gasCert);
                    cert = gasCert;
                }
                if (code != GasCode.Success)
                {
                    Misc.MsgBox("Could not retrieve calibration certificate.", MsgBoxStyle.Critical);
                    this.Close();
                    return;
                }
            }

            if (kind == 3)
            {
                SmokeCalibCert smokeCert = (SmokeCalibCert)cert;
                this.Text = "Smoke Meter Calibration Certificate";
                if (smokeCert.serialNo.Length == 0)
                {
                    // As on the report page, a blank serial number is asked for before printing.
                    smokeCert.serialNo = Interaction.InputBox("Enter smoke meter's serial number", "Enter serial no", "", 0, 0);
                }
                code = CGasMeter.PrintSmokeCalibrationCertificate(ref sb, ref smokeCert);
            }
            else
            {
                GasCalibCert gasCert = (GasCalibCert)cert;
                this.Text = "Gas Analyser Calibration Certificate";
                code = CGasMeter.PrintGasCalibrationCertificate(ref sb, ref gasCert, ambient);
            }
            if (code != GasCode.Success || sb.Length == 0)
            {
                Misc.MsgBox("Could not generate calibration certificate report.", MsgBoxStyle.Exclamation);
                this.Close();
                return;
            }
            wbReport.DocumentText = sb.ToString();
        }

        private void btnPrint_Click(object sender, EventArgs e)
        {
            wbReport.ShowPrintDialog();
        }

        private void InitializeComponent()
        {
            Panel panButtons = new Panel() { Dock = DockStyle.Bottom, Height = 40 };
            Button btnPrint = new Button() { Text = "Print...", Size = new Size(75, 25), Anchor = AnchorStyles.Top | AnchorStyles.Right };
            Button btnClose = new Button() { Text = "Close", Size = new Size(75, 25), Anchor = AnchorStyles.Top | AnchorStyles.Right, DialogResult = DialogResult.Cancel };
            wbReport = new WebBrowser() { Dock = DockStyle.Fill };

            this.ClientSize = new Size(760, 640);
            btnPrint.Location = new Point(this.ClientSize.Width - 168, 8);
            btnClose.Location = new Point(this.ClientSize.Width - 87, 8);
            btnPrint.Click += btnPrint_Click;
            panButtons.Controls.Add(btnPrint);
            panButtons.Controls.Add(btnClose);

            this.Controls.Add(wbReport);
            this.Controls.Add(panButtons);
            this.CancelButton = btnClose;
            this.ShowInTaskbar = false;
            this.StartPosition = FormStartPosition.CenterParent;
            this.Text = "Calibration Certificate";
            this.Load += frmReport_Load;
        }
    }
}
