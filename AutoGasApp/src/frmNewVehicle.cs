/*
 * Checks the typed make, model and series, rejects a new series that already exists, applies the
 * limit editor, then renames the handed-in items and adds any new series, flagging the database
 * for saving when anything changed. The constructor picks the TestCondition the LimitEditor works
 * on before InitializeComponent runs, because the limits group is laid out through that editor.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

using AutoGasLib;
using EmissionsDb;

namespace AutoGasApp
{
    /// <summary>
    /// Adds or edits a make, model or series of the emissions database. The items handed in are
    /// renamed in place on OK; a level handed in as null is added when its name is filled in (a new
    /// model needs a series too, as the database stores series lines). The limits are those of the
    /// series, or for a new series a copy of the general test limits, and can be changed only when
    /// allowLimitsEdit is set. Cancel changes nothing.
    /// </summary>
    public class frmNewVehicle : Form
    {
        private frmMainNew mainForm;
        private VehicleMake make;
        private VehicleModel model;
        private VehicleSeries series;
        /// <summary>
        /// Either the series' own conditions or a clone of the general ones; the clone is what
        /// db.Add receives for a new series.
        /// </summary>
        private TestCondition conditions;
        private LimitEditor limits;

        private TextBox txtMake;
        private TextBox txtModel;
        private TextBox txtSeries;

        public frmNewVehicle(GasSettings settings, VehicleMake make, VehicleModel model, VehicleSeries series, bool allowLimitsEdit, frmMainNew mainForm)
        {
            this.mainForm = mainForm;
            this.make = make;
            this.model = model;
            this.series = series;

            if (series != null && series.Conditions != null)
                conditions = series.Conditions;
            else
                conditions = settings.testConditions.Clone();
            // Must exist before InitializeComponent, which calls limits.AddTo.
            limits = new LimitEditor(settings, conditions);

            InitializeComponent(allowLimitsEdit);

            if (make != null)
                txtMake.Text = make.Title;
            if (model != null)
                txtModel.Text = model.Title;
            if (series != null)
                txtSeries.Text = series.Title;
            this.Text = (make == null) ? "New Vehicle" : "Vehicle";
        }

        private void btnOK_Click(object sender, EventArgs e)
        {
            EmissionsDatabase db = mainForm.getEmissionDb();
            // Names are compared and stored only after SimplifyText, so an edit that SimplifyText
            // undoes counts as no change.
            string sMake = EmissionsDatabase.SimplifyText(txtMake.Text);
            string sModel = EmissionsDatabase.SimplifyText(txtModel.Text);
            string sSeries = EmissionsDatabase.SimplifyText(txtSeries.Text);
            bool newSeries = false;
            bool changed = false;

            if (sMake.Length == 0)
            {
                Misc.DisplayErrorMsg("Please enter vehicle make.");
                txtMake.Focus();
                return;
            }
            // A model is required when one was handed in or for a whole new make; with only a make
            // handed in, a blank model means no new model.
            if ((model != null || make == null) && sModel.Length == 0)
            {
                Misc.DisplayErrorMsg("Please enter vehicle model.");
                txtModel.Focus();
                return;
            }
            // Example: make given, model null, model box blank, so no series is needed and only
            // the make is renamed.
            if (make == null || (model == null && sModel.Length > 0) || series != null)
            {
                if (sSeries.Length == 0)
                {
                    Misc.DisplayErrorMsg("Please enter vehicle series.");
                    txtSeries.Focus();
                    return;
                }
            }
            newSeries = (series == null) && (sSeries.Length > 0);
            if (newSeries)
            {
                // The lookup uses the handed-in item's title, which is still the old name here
                // because renaming happens further down.
                VehicleMake mk = db.findMake(make != null ? make.Title : sMake);
                VehicleModel md = (mk == null) ? null : mk.findModel(model != null ? model.Title : sModel);
                if (md != null && md.findSeries(sSeries) != null)
                {
                    Misc.DisplayErrorMsg("This vehicle is already in the database.");
                    txtSeries.Focus();
                    return;
                }
            }

            // Runs before any renaming, so limits that Apply rejects leave every item as it was.
            if (!limits.Apply())
                return;
            changed = limits.Changed || newSeries;

            if (make != null && make.Title != sMake)
            {
                make.Title = sMake;
                changed = true;
            }
            if (model != null && model.Title != sModel)
            {
                model.Title = sModel;
                changed = true;
            }
            if (series != null && series.Title != sSeries)
            {
                series.Title = sSeries;
                changed = true;
            }
            // Marks an existing series whose limits were edited.
            if (series != null && limits.Changed)
                series.Custom = true;

            if (newSeries)
            {
                // Titles are read after renaming, so the new series goes under the renamed make
                // and model; it is then found again to set Custom.
                VehicleMake mk = db.Add(make != null ? make.Title : sMake, model != null ? model.Title : sModel, sSeries, 0, conditions);
                VehicleSeries added = mk.findModel(model != null ? model.Title : sModel).findSeries(sSeries);
                added.Custom = true;
            }
            if (changed)
                db.RequireSave = true;

            this.DialogResult = DialogResult.OK;
            this.Close();
        }

        /// <summary>
        /// The limits group's height comes from the bottom AddTo returns, and the buttons and
        /// client height follow it; AddTo receives the negation of allowLimitsEdit.
        /// </summary>
        private void InitializeComponent(bool allowLimitsEdit)
        {
            Label lblMake = new Label() { Text = "Make:", Location = new Point(12, 15), AutoSize = true };
            Label lblModel = new Label() { Text = "Model:", Location = new Point(12, 45), AutoSize = true };
            Label lblSeries = new Label() { Text = "Series:", Location = new Point(12, 75), AutoSize = true };
            txtMake = new TextBox() { Location = new Point(110, 12), Size = new Size(260, 20) };
            txtModel = new TextBox() { Location = new Point(110, 42), Size = new Size(260, 20) };
            txtSeries = new TextBox() { Location = new Point(110, 72), Size = new Size(260, 20) };
            GroupBox grpLimits = new GroupBox() { Text = "Limits", Location = new Point(12, 104) };
            Button btnOK = new Button() { Text = "OK", Size = new Size(75, 25) };
            Button btnCancel = new Button() { Text = "Cancel", Size = new Size(75, 25), DialogResult = DialogResult.Cancel };

            int bottom = limits.AddTo(grpLimits, 18, !allowLimitsEdit);
            grpLimits.Size = new Size(380, bottom + 8);
            btnOK.Location = new Point(236, grpLimits.Bottom + 12);
            btnCancel.Location = new Point(317, grpLimits.Bottom + 12);
            btnOK.Click += btnOK_Click;

            this.Controls.AddRange(new Control[] { lblMake, txtMake, lblModel, txtModel, lblSeries, txtSeries, grpLimits, btnOK, btnCancel });
            this.AcceptButton = btnOK;
            this.CancelButton = btnCancel;
            this.ClientSize = new Size(404, btnOK.Bottom + 12);
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.ShowInTaskbar = false;
            this.StartPosition = FormStartPosition.CenterParent;
        }
    }
}
