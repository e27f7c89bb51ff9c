/*
 * A modal message dialog with a text label and up to three buttons, whose layout grows with the
 * screen width. Show sets the title and text. LoadInitial then resets every control to a fixed
 * base geometry, and LoadScaling enlarges it by a factor picked from the width of the monitor
 * under the mouse. That order matters because LoadScaling grows sizes with += from whatever they
 * currently are. The style then decides which buttons are visible, with their captions and
 * DialogResult values, and ShowDialog returns the result of the button pressed. Buttons run right
 * to left: btn1 is rightmost, btn2 sits beside it and btn3 is furthest left.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace AutoGasApp
{
    public class CustomMsgBox : Form
    {
        /// <summary>
        /// Enlargement factor chosen by LoadScaling from the screen width; 1 leaves the base layout
        /// unchanged.
        /// </summary>
        private float scale = 0f;

        private IContainer components = null;
        private Button btn2;
        private Button btn3;
        private Label lblMessage;
        private Button btn1;

        public CustomMsgBox()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Puts the form, buttons and label back to fixed base sizes and positions on each Show, so
        /// scaling always starts from the same baseline. btn1 sits 15 px from the right and 38 px
        /// above the bottom, and each further button steps 5 px left of the previous one. With
        /// width 500: btn1.Left = 500-120-15 = 365, btn2.Left = 365-120-5 = 240, btn3.Left =
        /// 240-120-5 = 115, all at Top 200-37-38 = 125.
        /// </summary>
        private void LoadInitial()
        {
            this.Height = 200;
            this.Width = 500;

            btn1.Height = 37;
            btn1.Width = 120;
            btn1.Font = new Font("Microsoft Sans Serif", 10F, FontStyle.Regular);
            btn1.Top = this.Height - btn1.Height - 38;
            btn1.Left = this.Width - btn1.Width - 15;
            btn1.Visible = true;

            btn2.Height = 37;
            btn2.Width = 120;
            btn2.Font = new Font("Microsoft Sans Serif", 10F, FontStyle.Regular);
            btn2.Top = btn1.Top;
            btn2.Left = btn1.Left - btn2.Width - 5;
            btn2.Visible = true;

            btn3.Height = 37;
            btn3.Width = 120;
            btn3.Font = new Font("Microsoft Sans Serif", 10F, FontStyle.Regular);
            btn3.Top = btn2.Top;
            btn3.Left = btn2.Left - btn3.Width - 5;
            btn3.Visible = true;

            // The label fills the area above the buttons: 200-37-30 = 133 high and 500-30 = 470
            // wide.
            lblMessage.Height = this.Height - btn1.Height - 30;
            lblMessage.Width = this.Width - 30;
            lblMessage.Font = new Font("Microsoft Sans Serif", 10F, FontStyle.Regular);
            lblMessage.Top = 15;
            lblMessage.Left = 15;
        }

        /// <summary>
        /// Maps the monitor width to a scale step. The form and label grow by s = 0.6(scale-1) and
        /// the label font by r = scale-1. The buttons grow by the smaller m = 0.25(scale-1), and
        /// their fonts by 1.5m.
        /// </summary>
        private void LoadScaling()
        {
            // Use the width of the single monitor the dialog is centred on, not the span of all
            // monitors.
            int screenWidth = Screen.FromPoint(Cursor.Position).Bounds.Width;

            if (screenWidth >= 1920)
            {
                scale = 4.5f;
            }
            else if (screenWidth >= 1680)
            {
                scale = 4.0f;
            }
            else if (screenWidth >= 1440)
            {
                scale = 3.5f;
            }
            else if (screenWidth >= 1280)
            {
                scale = 3.0f;
            }
            else if (screenWidth >= 1024)
            {
                scale = 2.0f;
            }
            else
            {
                scale = 1f;
            }

            // Below 1024 px wide, scale stays 1 and the base layout from LoadInitial is kept.
            if (scale > 1)
            {
                float fontSize;

                // At 1920 px, scale 4.5 gives m = 0.875, s = 2.1 and r = 3.5. The form becomes
                // 200+420 = 620 by 500+1050 = 1550 and the label font 10+35 = 45. Each button
                // becomes 37+32 = 69 by 120+105 = 225, with font 10+13.125 = 23.125.
                float m = (scale - 1) * 0.25f;
                float s = (scale - 1) * 0.6f;
                float r = (scale - 1);

                // set form size
                this.Height += (int)(this.Height * s);
                this.Width += (int)(this.Width * s);

                lblMessage.Height += (int)(lblMessage.Height * s);
                lblMessage.Width += (int)(lblMessage.Width * s);

                fontSize = lblMessage.Font.Size + (lblMessage.Font.Size * r);
                lblMessage.Font = new Font("Microsoft Sans Serif", fontSize, FontStyle.Regular);

                btn1.Height += (int)(btn1.Height * m);
                btn1.Width += (int)(btn1.Width * m);

                fontSize = btn1.Font.Size + (btn1.Font.Size * (m * 1.5f));
                btn1.Font = new Font("Microsoft Sans Serif", fontSize, FontStyle.Regular);

                // Button positions are recomputed from the enlarged form, since LoadInitial placed
                // them against the smaller size.
                btn1.Top = this.Height - btn1.Height - 38;
                btn1.Left = this.Width - btn1.Width - 15;

                btn2.Height += (int)(btn2.Height * m);
                btn2.Width += (int)(btn2.Width * m);

                fontSize = btn2.Font.Size + (btn2.Font.Size * (m * 1.5f));
                btn2.Font = new Font("Microsoft Sans Serif", fontSize, FontStyle.Regular);

                btn2.Top = btn1.Top;
                // The gap between buttons grows too: at scale 4.5 it is (int)22.5 = 22 px.
                btn2.Left = btn1.Left - btn2.Width - (int)(5 * scale);

                btn3.Height += (int)(btn3.Height * m);
                btn3.Width += (int)(btn3.Width * m);

                fontSize = btn3.Font.Size + (btn3.Font.Size * (m * 1.5f));
                btn3.Font = new Font("Microsoft Sans Serif", fontSize, FontStyle.Regular);

                btn3.Top = btn2.Top;
                btn3.Left = btn2.Left - btn3.Width - (int)(5 * scale);
            }
        }

        /// <summary>
        /// message must not be null, because message.Length is read before anything else.
        /// </summary>
        public DialogResult Show(string title, string message, CustomMsgBoxStyle style)
        {
            int msgLength = message.Length;
            int msgTrimmedLength = message.Replace(Environment.NewLine, string.Empty).Length;

            this.Text = title;
            lblMessage.Text = message;

            LoadInitial();
            LoadScaling();

            // Each case sets captions and results for the buttons it shows and hides the rest,
            // which LoadInitial had made visible again. Any style not listed falls to the
            // OK/Cancel default.
            switch (style)
            {
                case CustomMsgBoxStyle.ALERT:
                    btn3.Visible = false;
                    btn2.Visible = false;

                    btn1.Text = "OK";
                    btn1.DialogResult = DialogResult.OK;
                    break;

                case CustomMsgBoxStyle.YESNO:
                    btn3.Visible = false;

                    btn2.Text = "YES";
                    btn2.DialogResult = DialogResult.Yes;

                    btn1.Text = "NO";
                    btn1.DialogResult = DialogResult.No;
                    break;

                case CustomMsgBoxStyle.YESNOCANCEL:
                    btn3.Text = "YES";
                    btn3.DialogResult = DialogResult.Yes;

                    btn2.Text = "NO";
                    btn2.DialogResult = DialogResult.No;

                    btn1.Text = "Cancel";
                    btn1.DialogResult = DialogResult.Cancel;
                    break;

                default :
                    btn3.Visible = false;

                    btn2.Text = "OK";
                    btn2.DialogResult = DialogResult.OK;

                    btn1.Text = "Cancel";
                    btn1.DialogResult = DialogResult.Cancel;
                    break;
            }

            // Blocks until the form closes. A button whose DialogResult is not None closes the
            // modal form, and its value is returned.
            return ShowDialog();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Designer layout. The sizes, positions and fonts set here are overwritten by LoadInitial
        /// on each Show, while settings such as label alignment, border style and start position
        /// still apply.
        /// </summary>
        private void InitializeComponent()
        {
            this.btn2 = new Button();
            this.btn3 = new Button();
            this.lblMessage = new Label();
            this.btn1 = new Button();
            this.SuspendLayout();
            //
            // btn2
            //
            this.btn2.DialogResult = DialogResult.Cancel;
            this.btn2.Location = new Point(240, 126);
            this.btn2.Margin = new Padding(4);
            this.btn2.Name = "btn2";
            this.btn2.Size = new Size(120, 37);
            this.btn2.TabIndex = 7;
            this.btn2.Text = "Button 2";
            this.btn2.UseVisualStyleBackColor = true;
            //
            // btn3
            //
            this.btn3.DialogResult = DialogResult.Cancel;
            this.btn3.Location = new Point(112, 126);
            this.btn3.Margin = new Padding(4);
            this.btn3.Name = "btn3";
            this.btn3.Size = new Size(120, 37);
            this.btn3.TabIndex = 5;
            this.btn3.Text = "Button 3";
            this.btn3.UseVisualStyleBackColor = true;
            //
            // lblMessage
            //
            this.lblMessage.Font = new Font("Microsoft Sans Serif", 7F, FontStyle.Regular, GraphicsUnit.Point, ((byte)(0)));
            this.lblMessage.Location = new Point(10, 9);
            this.lblMessage.Margin = new Padding(4, 0, 4, 0);
            this.lblMessage.Name = "lblMessage";
            this.lblMessage.Size = new Size(471, 113);
            this.lblMessage.TabIndex = 4;
            this.lblMessage.Text = "Prompt Message";
            this.lblMessage.TextAlign = ContentAlignment.MiddleCenter;
            //
            // btn1
            //
            this.btn1.DialogResult = DialogResult.Cancel;
            this.btn1.Location = new Point(368, 126);
            this.btn1.Margin = new Padding(4);
            this.btn1.Name = "btn1";
            this.btn1.Size = new Size(120, 37);
            this.btn1.TabIndex = 8;
            this.btn1.Text = "Button 1";
            this.btn1.UseVisualStyleBackColor = true;
            //
            // CustomMsgBox
            //
            this.AutoScaleDimensions = new SizeF(8F, 16F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.ClientSize = new Size(494, 172);
            this.Controls.Add(this.btn1);
            this.Controls.Add(this.btn2);
            this.Controls.Add(this.btn3);
            this.Controls.Add(this.lblMessage);
            this.Font = new Font("Microsoft Sans Serif", 10F, FontStyle.Regular, GraphicsUnit.Point, ((byte)(0)));
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.Margin = new Padding(4);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "CustomMsgBox";
            this.StartPosition = FormStartPosition.CenterScreen;
            this.Text = "Title";
            this.ResumeLayout(false);
        }
    }
}
