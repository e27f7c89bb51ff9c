/*
 * A fixed-border dialog, centred on screen, that only shows a label saying data is loading from
 * the device; it has no behaviour beyond this designer layout.
 */
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace AutoGasApp
{
    public class LoadingWindow : System.Windows.Forms.Form
    {
        private System.ComponentModel.IContainer components = null;
        private Label label1;

        public LoadingWindow()
        {
            InitializeComponent();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.label1 = new Label();
            this.SuspendLayout();
            //
            // label1
            //
            this.label1.AutoSize = true;
            this.label1.Font = new Font("Microsoft Sans Serif", 10F, FontStyle.Regular, GraphicsUnit.Point, ((byte)(0)));
            this.label1.Location = new Point(93, 59);
            this.label1.Name = "label1";
            this.label1.Size = new Size(184, 17);
            this.label1.TabIndex = 0;
            this.label1.Text = "Loading data from device ...";
            this.label1.TextAlign = ContentAlignment.MiddleCenter;
            //
            // LoadingWindow
            //
            this.AutoScaleDimensions = new SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.BackgroundImageLayout = ImageLayout.Center;
            this.ClientSize = new Size(365, 153);
            this.Controls.Add(this.label1);
            this.DoubleBuffered = true;
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.Name = "LoadingWindow";
            this.StartPosition = FormStartPosition.CenterScreen;
            this.Text = "AutoTest Emission Tester";
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
