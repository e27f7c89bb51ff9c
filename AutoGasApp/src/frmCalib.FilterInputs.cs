/*
 * Keeps three pairs of smoke filter text boxes linked, so that an edit in one box of a pair is
 * passed to update_TextBoxValue with its partner as the target and a SmokeUnit. The cbValueToggle
 * check box decides which box of each pair is the input, so only one handler in each pair acts on
 * a change.
 */
using System;
using System.Windows.Forms;
using AutoGasLib;
using GasLibVb;

namespace AutoGasApp
{
    public partial class frmCalib : Form
    {
        #region "TextBox Changed Event Handler"
        /// <summary>
        /// 「スモーク零調終了補正値」のFilter☓のテキストボックスの値変更のハンドラー
        /// </summary>
        private void tbSmCalibFilter1_TextChanged(object sender, EventArgs e)
        {
            // With the toggle off, the opacity box is the input. The partner's handler returns
            // early in that state, so the update it causes does not come back here.
            if (cbValueToggle.Checked) return;

            update_TextBoxValue(tbSmCalibFilterK1, (TextBox)sender, SmokeUnit.Opacity);
        }

        private void tbSmCalibFilter2_TextChanged(object sender, EventArgs e)
        {
            if (cbValueToggle.Checked) return;

            update_TextBoxValue(tbSmCalibFilterK2, (TextBox)sender, SmokeUnit.Opacity);
        }

        private void tbSmCalibFilter3_TextChanged(object sender, EventArgs e)
        {
            if (cbValueToggle.Checked) return;

            update_TextBoxValue(tbSmCalibFilterK3, (TextBox)sender, SmokeUnit.Opacity);
        }


        private void tbSmCalibFilterK1_TextChanged(object sender, EventArgs e)
        {
            // With the toggle on, the coefficient box drives instead. These handlers mirror the
            // opacity ones with the roles swapped.
            if (!cbValueToggle.Checked) return;

            update_TextBoxValue(tbSmCalibFilter1, (TextBox)sender, SmokeUnit.Coefficient);
        }

        private void tbSmCalibFilterK2_TextChanged(object sender, EventArgs e)
        {
            if (!cbValueToggle.Checked) return;

            update_TextBoxValue(tbSmCalibFilter2, (TextBox)sender, SmokeUnit.Coefficient);
        }

        private void tbSmCalibFilterK3_TextChanged(object sender, EventArgs e)
        {
            if (!cbValueToggle.Checked) return;

            update_TextBoxValue(tbSmCalibFilter3, (TextBox)sender, SmokeUnit.Coefficient);
        }
        #endregion "TextBox Changed Event Handler"

        /// <summary>
        /// 実際のHC標準ガス種類のコンボボックス値変更イベントハンドラ
        /// </summary>
        private void cbActualHcType_SelectedIndexChanged(object sender, EventArgs e)
        {
        }

        protected override void Dispose(bool disposing)
        {
            // The designer components are released only on an explicit Dispose, not from a
            // finalizer.
            if (disposing && components != null)
            {
                components.Dispose();
            }
            // Runs in both cases so the Form base releases its own resources.
            base.Dispose(disposing);
        }
    }
}
