/*
 * Controls are built row by row through AddNumber, AddFlag and AddErrors. Each adds a loader that
 * copies the current Simulator value into its control and a handler that writes changes back.
 * SetSimulator runs all loaders with loading set, so the handlers don't write the loaded values
 * back.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

using AutoGasLib;
using GasLibVb;

namespace AutoGasApp
{
    /// <summary>
    /// Simulator build only: sets what the Simulator reports. Each box writes its Simulator field as
    /// soon as it changes; SetSimulator binds the window to another Simulator and shows its values.
    /// </summary>
    public class frmSimCtrl : Form
    {
        private Simulator sim;
        private bool loading;
        private List<Action> loaders = new List<Action>();
        /// <summary>
        /// The next free y position; each helper advances it by its row's height.
        /// </summary>
        private int top = 12;

        public frmSimCtrl(Simulator sim)
        {
            InitializeComponent();
            SetSimulator(sim);
        }

        public void SetSimulator(Simulator sim)
        {
            this.sim = sim;
            // With null the window is disabled and keeps showing the previous values.
            this.Enabled = (sim != null);
            if (sim == null)
                return;
            loading = true;
            foreach (Action load in loaders)
                load();
            loading = false;
        }

        private void AddNumber(string title, decimal min, decimal max, int decimals, Func<float> get, Action<float> set)
        {
            NumericUpDown num = new NumericUpDown() { Location = new Point(200, top), Size = new Size(100, 20), Minimum = min, Maximum = max, DecimalPlaces = decimals };
            // One step of the last shown decimal: 2 decimals gives 0.01, 0 gives 1.
            num.Increment = (decimal)Math.Pow(10, -decimals);
            Controls.Add(new Label() { Text = title, Location = new Point(12, top + 3), AutoSize = true });
            Controls.Add(num);
            // Clamped because NumericUpDown throws on a Value outside its range; for example a
            // Simulator Co of 17 shows as 15, and the Simulator is left unchanged because loading
            // is set.
            loaders.Add(() => num.Value = Math.Max(min, Math.Min(max, (decimal)get())));
            num.ValueChanged += (s, e) => { if (!loading) set((float)num.Value); };
            top += 26;
        }

        private void AddFlag(string title, Func<bool> get, Action<bool> set)
        {
            CheckBox chk = new CheckBox() { Text = title, Location = new Point(12, top), AutoSize = true };
            Controls.Add(chk);
            loaders.Add(() => chk.Checked = get());
            chk.CheckedChanged += (s, e) => { if (!loading) set(chk.Checked); };
            top += 24;
        }

        /// <summary>
        /// Errors ticked here are reported on top of those the Simulator works out itself.
        /// </summary>
        private void AddErrors()
        {
            CheckedListBox list = new CheckedListBox() { Location = new Point(12, top + 18), Size = new Size(288, 120), CheckOnClick = true };
            Controls.Add(new Label() { Text = "Further errors reported:", Location = new Point(12, top), AutoSize = true });
            Controls.Add(list);
            foreach (GasErrorCode code in Enum.GetValues(typeof(GasErrorCode)))
                list.Items.Add(code);
            loaders.Add(() =>
            {
                for (int i = 0; i < list.Items.Count; i++)
                    list.SetItemChecked(i, (sim.ExtraErrors & (uint)(GasErrorCode)list.Items[i]) != 0);
            });
            // ItemCheck fires before the check changes, so the new state is taken from e.NewValue.
            list.ItemCheck += (s, e) =>
            {
                if (loading)
                    return;
                uint bit = (uint)(GasErrorCode)list.Items[e.Index];
                if (e.NewValue == CheckState.Checked)
                    sim.ExtraErrors |= bit;
                else
                    sim.ExtraErrors &= ~bit;
            };
            // 18 for the label, 120 for the list, and 8 of gap.
            top += 146;
        }

        private void InitializeComponent()
        {
            AddNumber("CO (% vol)", 0, 15, 2, () => sim.Co, v => sim.Co = v);
            AddNumber("CO2 (% vol)", 0, 20, 2, () => sim.Co2, v => sim.Co2 = v);
            AddNumber("O2 (% vol)", 0, 25, 2, () => sim.O2, v => sim.O2 = v);
            AddNumber("HC (ppm)", 0, 20000, 0, () => sim.Hc, v => sim.Hc = v);
            AddNumber("NOx (ppm)", 0, 5000, 0, () => sim.NOx, v => sim.NOx = v);
            AddNumber("Engine speed (rpm)", 0, 10000, 0, () => sim.Rpm, v => sim.Rpm = v);
            AddNumber("Oil temperature (°C)", -40, 200, 0, () => sim.OilTemp, v => sim.OilTemp = v);
            AddNumber("Warm-up time left (s)", 0, 3600, 0, () => sim.WarmUpSeconds, v => sim.WarmUpSeconds = v);
            AddNumber("HC in zero air (ppm)", 0, 1000, 0, () => sim.ZeroAirHc, v => sim.ZeroAirHc = v);
            AddNumber("HC residue in line (ppm)", 0, 1000, 0, () => sim.HcResidue, v => sim.HcResidue = v);
            AddNumber("Leak rate (mbar/s)", 0, 1000, 1, () => sim.LeakRate, v => sim.LeakRate = v);
            AddFlag("Leak-check stopper on probe", () => sim.ProbeSealed, v => sim.ProbeSealed = v);
            AddFlag("On battery", () => sim.OnBattery, v => sim.OnBattery = v);
            AddFlag("Smoke meter connected", () => sim.SmokeMeterConnected, v => sim.SmokeMeterConnected = v);
            AddErrors();

            this.ClientSize = new Size(312, top + 4);
            this.FormBorderStyle = FormBorderStyle.FixedToolWindow;
            this.ShowInTaskbar = false;
            this.StartPosition = FormStartPosition.Manual;
            this.Location = new Point(0, 0);
            this.Text = "Simulator";
        }
    }
}
