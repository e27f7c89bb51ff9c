/*
 * Collects first name, last name and ID for one examiner, each capped at 32 characters and trimmed
 * on OK. OK checks that a name is present before writing the fields into the examiner; the caller
 * then reads GetResult and GetExaminer. Cancel closes through the form's CancelButton.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

using AutoGasLib;

namespace AutoGasApp
{
    /// <summary>
    /// Adds or edits one examiner. An examiner handed in is changed in place on OK, so the caller's
    /// database holds the new values; with null a new examiner is made. Cancel changes nothing.
    /// </summary>
    public class frmNewExaminer : Form
    {
        private Examiner examiner;
        /// <summary>
        /// Stays Cancel unless OK passes validation, so any other way of closing reports Cancel.
        /// </summary>
        private DialogResult result = DialogResult.Cancel;

        private TextBox txtFirstName;
        private TextBox txtLastName;
        private TextBox txtId;
        private Button btnOK;
        private Button btnCancel;

        public frmNewExaminer(Examiner examiner)
        {
            InitializeComponent();

            this.examiner = examiner;
            if (examiner != null)
            {
                this.Text = "Edit Examiner";
                txtFirstName.Text = examiner.firstName;
                txtLastName.Text = examiner.lastName;
                txtId.Text = examiner.id;
            }
        }

        public DialogResult GetResult()
        {
            return result;
        }

        public Examiner GetExaminer()
        {
            return examiner;
        }

        /// <summary>
        /// A name is required: first or last name must hold more than spaces.
        /// </summary>
        private void btnOK_Click(object sender, EventArgs e)
        {
            // Joins both names before trimming, so a last name alone passes while two boxes
            // holding only spaces fail.
            if ((txtFirstName.Text + txtLastName.Text).Trim().Length == 0)
            {
                Misc.DisplayErrorMsg("Please enter the examiner's name.");
                txtFirstName.Focus();
                return;
            }

            // A new examiner is only created here, so GetExaminer returns null after an add that
            // was cancelled.
            if (examiner == null)
                examiner = new Examiner();
            examiner.firstName = txtFirstName.Text.Trim();
            examiner.lastName = txtLastName.Text.Trim();
            examiner.id = txtId.Text.Trim();

            result = DialogResult.OK;
            this.DialogResult = DialogResult.OK;
            this.Close();
        }

        private void InitializeComponent()
        {
            Label lblFirstName = new Label();
            Label lblLastName = new Label();
            Label lblId = new Label();
            txtFirstName = new TextBox();
            txtLastName = new TextBox();
            txtId = new TextBox();
            btnOK = new Button();
            btnCancel = new Button();

            lblFirstName.Text = "First name:";
            lblFirstName.Location = new Point(12, 15);
            lblFirstName.AutoSize = true;
            txtFirstName.Location = new Point(110, 12);
            txtFirstName.Size = new Size(200, 20);
            txtFirstName.MaxLength = 32;

            lblLastName.Text = "Last name:";
            lblLastName.Location = new Point(12, 45);
            lblLastName.AutoSize = true;
            txtLastName.Location = new Point(110, 42);
            txtLastName.Size = new Size(200, 20);
            txtLastName.MaxLength = 32;

            lblId.Text = "ID:";
            lblId.Location = new Point(12, 75);
            lblId.AutoSize = true;
            txtId.Location = new Point(110, 72);
            txtId.Size = new Size(200, 20);
            txtId.MaxLength = 32;

            btnOK.Text = "OK";
            btnOK.Location = new Point(154, 108);
            btnOK.Size = new Size(75, 25);
            btnOK.Click += btnOK_Click;

            btnCancel.Text = "Cancel";
            btnCancel.Location = new Point(235, 108);
            btnCancel.Size = new Size(75, 25);
            btnCancel.DialogResult = DialogResult.Cancel;

            this.Controls.AddRange(new Control[] { lblFirstName, txtFirstName, lblLastName, txtLastName, lblId, txtId, btnOK, btnCancel });
            this.AcceptButton = btnOK;
            this.CancelButton = btnCancel;
            this.ClientSize = new Size(324, 145);
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.ShowInTaskbar = false;
            this.StartPosition = FormStartPosition.CenterParent;
            this.Text = "New Examiner";
        }
    }
}
