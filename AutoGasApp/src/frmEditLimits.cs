/*
 * Lets the user edit a test condition's idle and fast-idle limits in a dialog. frmEditLimits only
 * hosts a LimitEditor. The editor builds the rows of labels and text boxes and returns their
 * bottom edge so the form can size itself. On OK the form runs Apply, which checks every box
 * before writing any of them. The editor keeps each box's starting text in its Tag and writes back
 * only the boxes whose text differs, converting CO between ppm and percent when the settings ask
 * for it.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

using AutoGasLib;
using EmissionsDb;

namespace AutoGasApp
{
    /// <summary>
    /// Edits the idle and fast-idle limits of a TestCondition in place; the rows and their titles
    /// are those PageOptions lists, and whichLimit (a row title, or null) gets the focus. The
    /// condition changes only on OK.
    /// </summary>
    public class frmEditLimits : Form
    {
        private LimitEditor editor;
        private string whichLimit;
        /// <summary>
        /// Stays Cancel unless Apply succeeded, so Cancel, Escape or the close box all leave it as
        /// Cancel for getResult.
        /// </summary>
        private DialogResult result = DialogResult.Cancel;

        public frmEditLimits(GasSettings settings, TestCondition conditions, string whichLimit)
        {
            this.whichLimit = whichLimit;
            editor = new LimitEditor(settings, conditions);
            InitializeComponent();
        }

        public DialogResult getResult()
        {
            return result;
        }

        private void frmEditLimits_Shown(object sender, EventArgs e)
        {
            // A null or unknown whichLimit finds no row, and the focus stays where the form put
            // it.
            TextBox box = editor.Find(whichLimit);
            if (box != null)
            {
                box.Focus();
                box.SelectAll();
            }
        }

        private void btnOK_Click(object sender, EventArgs e)
        {
            // A failed Apply has already shown its message and focused the bad box; the dialog
            // stays open and nothing was written.
            if (!editor.Apply())
                return;
            result = DialogResult.OK;
            this.DialogResult = DialogResult.OK;
            this.Close();
        }

        /// <summary>
        /// The buttons sit 12 px below the editor's bottom edge and are 25 px high, and a client
        /// height of bottom + 49 leaves another 12 px below them: 12 + 25 + 12 = 49.
        /// </summary>
        private void InitializeComponent()
        {
            Button btnOK = new Button();
            Button btnCancel = new Button();
            int bottom = editor.AddTo(this, 12, false);

            btnOK.Text = "OK";
            btnOK.Location = new Point(226, bottom + 12);
            btnOK.Size = new Size(75, 25);
            btnOK.Click += btnOK_Click;

            btnCancel.Text = "Cancel";
            btnCancel.Location = new Point(307, bottom + 12);
            btnCancel.Size = new Size(75, 25);
            btnCancel.DialogResult = DialogResult.Cancel;

            this.Controls.Add(btnOK);
            this.Controls.Add(btnCancel);
            this.AcceptButton = btnOK;
            this.CancelButton = btnCancel;
            this.ClientSize = new Size(394, bottom + 49);
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.ShowInTaskbar = false;
            this.StartPosition = FormStartPosition.CenterParent;
            this.Text = "Edit Test Limits";
            this.Shown += frmEditLimits_Shown;
        }
    }

    /// <summary>
    /// One row per limit, as PageOptions.ShowConditions lists them: a title, the idle and the
    /// fast-idle value and the unit. CO is shown and typed in ppm when settings.coAsPpm is set. "-"
    /// or an empty box means no limit. Used by frmEditLimits and frmNewVehicle.
    /// </summary>
    internal class LimitEditor
    {
        private class Row
        {
            public string title;
            public GTLimit idle;
            public GTLimit fastIdle;
            /// <summary>
            /// Picks which side of the limit a row edits: the two RPM rows share the same Rpm
            /// limits, one reading and writing MinLimit, the other MaxLimit.
            /// </summary>
            public bool isMin;
            public bool isCo;
            /// <summary>
            /// Created by AddTo; Find, Apply and Store rely on AddTo having run first.
            /// </summary>
            public TextBox txtIdle;
            public TextBox txtFastIdle;
        }

        private List<Row> rows = new List<Row>();
        private bool coAsPpm;

        /// <summary>
        /// Set by Apply when it wrote at least one limit.
        /// </summary>
        public bool Changed;

        public LimitEditor(GasSettings settings, TestCondition c)
        {
            coAsPpm = settings.coAsPpm;
            AddRow("RPM (Min)", c.idle.Rpm, c.fastIdle.Rpm, true, false);
            AddRow("RPM (Max)", c.idle.Rpm, c.fastIdle.Rpm, false, false);
            // Gas rows appear only for a gas analyser or combo, giving 7 rows with them and 3
            // without.
            if (settings.isGasAnalyser || settings.isCombo)
            {
                AddRow("CO", c.idle.Co, c.fastIdle.Co, false, true);
                AddRow("HC", c.idle.Hc, c.fastIdle.Hc, false, false);
                AddRow("NOx", c.idle.Nox, c.fastIdle.Nox, false, false);
                AddRow("Lambda (max)", c.idle.Lambda, c.fastIdle.Lambda, false, false);
            }
            AddRow("Oil Temperature (min)", c.idle.Oil, c.fastIdle.Oil, true, false);
        }

        private void AddRow(string title, GTLimit idle, GTLimit fastIdle, bool isMin, bool isCo)
        {
            rows.Add(new Row() { title = title, idle = idle, fastIdle = fastIdle, isMin = isMin, isCo = isCo });
        }

        /// <summary>
        /// Lays the rows out on parent from top down and returns the bottom edge.
        /// </summary>
        public int AddTo(Control parent, int top, bool readOnly)
        {
            Label hdrIdle = new Label() { Text = "Idle", Location = new Point(160, top), AutoSize = true };
            Label hdrFast = new Label() { Text = "Fast Idle", Location = new Point(250, top), AutoSize = true };
            parent.Controls.Add(hdrIdle);
            parent.Controls.Add(hdrFast);
            // Rows start 20 px under the headers and step 26 px each: with top 12 and 7 rows, the
            // returned bottom is 12 + 20 + 7 × 26 = 214.
            top += 20;
            foreach (Row row in rows)
            {
                GTLimit shown = Shown(row, row.idle);
                Label lbl = new Label() { Text = row.title, Location = new Point(12, top + 3), AutoSize = true };
                row.txtIdle = new TextBox() { Location = new Point(160, top), Size = new Size(80, 20), ReadOnly = readOnly };
                row.txtFastIdle = new TextBox() { Location = new Point(250, top), Size = new Size(80, 20), ReadOnly = readOnly };
                // The unit is taken from the idle limit as displayed, after any ppm conversion,
                // and serves both columns.
                Label unit = new Label() { Text = shown.Unit, Location = new Point(338, top + 3), AutoSize = true };
                row.txtIdle.Text = Print(row, row.idle);
                row.txtFastIdle.Text = Print(row, row.fastIdle);
                // Apply compares each box's text against this starting text to find the boxes the
                // user changed.
                row.txtIdle.Tag = row.txtIdle.Text;
                row.txtFastIdle.Tag = row.txtFastIdle.Text;
                parent.Controls.AddRange(new Control[] { lbl, row.txtIdle, row.txtFastIdle, unit });
                top += 26;
            }
            return top;
        }

        public TextBox Find(string title)
        {
            foreach (Row row in rows)
            {
                // Titles must match exactly; the idle box of the first matching row is returned.
                if (row.title == title)
                    return row.txtIdle;
            }
            return null;
        }

        /// <summary>
        /// Checks every box first, then writes only the boxes whose text changed: idle and fast
        /// idle may share one limit object, and an unchanged box must not undo the other's edit.
        /// Returns false, after a message, when a box holds no number.
        /// </summary>
        public bool Apply()
        {
            float v;
            foreach (Row row in rows)
            {
                foreach (TextBox box in new TextBox[] { row.txtIdle, row.txtFastIdle })
                {
                    if (!Parse(box.Text, out v))
                    {
                        Misc.DisplayErrorMsg("Please enter a valid value for " + row.title + ".");
                        box.Focus();
                        return false;
                    }
                }
            }
            // Writing starts only after every box has parsed, so one bad box leaves the condition
            // wholly untouched.
            foreach (Row row in rows)
            {
                // The comparison is on text, so retyping "5" as "5.0" counts as a change and is
                // written.
                if (row.txtIdle.Text != (string)row.txtIdle.Tag)
                {
                    Store(row, row.idle, row.txtIdle.Text);
                    Changed = true;
                }
                if (row.txtFastIdle.Text != (string)row.txtFastIdle.Tag)
                {
                    Store(row, row.fastIdle, row.txtFastIdle.Text);
                    Changed = true;
                }
            }
            return true;
        }

        private GTLimit Shown(Row row, GTLimit limit)
        {
            if (row.isCo && coAsPpm)
                return GTLimit.NewCoToCoPPM(limit);
            return limit;
        }

        private string Print(Row row, GTLimit limit)
        {
            GTLimit shown = Shown(row, limit);
            // A minimum row prints MinLimit and every other row prints MaxLimit.
            return shown.PrintValue(row.isMin ? shown.MinLimit : shown.MaxLimit, false);
        }

        private static bool Parse(string text, out float v)
        {
            text = text.Trim();
            // A blank box or a lone "-" is accepted as no limit and becomes GTLimit.UNDEFINED.
            if (text.Length == 0 || text == "-")
            {
                v = GTLimit.UNDEFINED;
                return true;
            }
            // float.TryParse reads the number in the current culture's format.
            return float.TryParse(text, out v);
        }

        private void Store(Row row, GTLimit limit, string text)
        {
            float v;
            // The return value is ignored because Apply has already parsed this same text
            // successfully.
            Parse(text, out v);
            // UNDEFINED skips the conversion, so the no-limit marker is stored unchanged; any
            // other CO value typed in ppm is stored back as percent.
            if (v != GTLimit.UNDEFINED && row.isCo && coAsPpm)
                v = Units.GasPpmToPercent(v);
            if (row.isMin)
                limit.MinLimit = v;
            else
                limit.MaxLimit = v;
        }
    }
}
