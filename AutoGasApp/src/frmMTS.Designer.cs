using System.Drawing;
using System.Windows.Forms;

namespace AutoGasApp
{
    partial class frmMTS
    {
        /// <summary>
        ///  Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        ///  Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code
        /// <summary>
        ///  Required method for Designer support - do not modify
        ///  the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.lblVRN = new System.Windows.Forms.Label();
            this.btnPublish = new System.Windows.Forms.Button();
            this.btnCancel = new System.Windows.Forms.Button();
            this.cbWorkOrders = new System.Windows.Forms.ComboBox();
            this.lblWorkOrderNumber = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // lblVRN
            // 
            this.lblVRN.Font = new System.Drawing.Font("Microsoft Sans Serif", 11.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblVRN.Location = new System.Drawing.Point(12, 9);
            this.lblVRN.Name = "lblVRN";
            this.lblVRN.Size = new System.Drawing.Size(240, 23);
            this.lblVRN.TabIndex = 1;
            this.lblVRN.Text = "Vehicle Registration: #####";
            this.lblVRN.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // btnPublish
            // 
            this.btnPublish.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.btnPublish.Location = new System.Drawing.Point(42, 114);
            this.btnPublish.Name = "btnPublish";
            this.btnPublish.Size = new System.Drawing.Size(88, 27);
            this.btnPublish.TabIndex = 3;
            this.btnPublish.Text = "Publish";
            this.btnPublish.UseVisualStyleBackColor = true;
            this.btnPublish.Click += new System.EventHandler(this.btnPublish_Click);
            // 
            // btnCancel
            // 
            this.btnCancel.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.btnCancel.Location = new System.Drawing.Point(137, 114);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(88, 27);
            this.btnCancel.TabIndex = 4;
            this.btnCancel.Text = "Cancel";
            this.btnCancel.UseVisualStyleBackColor = true;
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // cbWorkOrders
            // 
            this.cbWorkOrders.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbWorkOrders.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.cbWorkOrders.FormattingEnabled = true;
            this.cbWorkOrders.Location = new System.Drawing.Point(42, 75);
            this.cbWorkOrders.Name = "cbWorkOrders";
            this.cbWorkOrders.Size = new System.Drawing.Size(183, 24);
            this.cbWorkOrders.TabIndex = 5;
            // 
            // lblWorkOrderNumber
            // 
            this.lblWorkOrderNumber.Font = new System.Drawing.Font("Microsoft Sans Serif", 11.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblWorkOrderNumber.Location = new System.Drawing.Point(42, 49);
            this.lblWorkOrderNumber.Name = "lblWorkOrderNumber";
            this.lblWorkOrderNumber.Size = new System.Drawing.Size(183, 23);
            this.lblWorkOrderNumber.TabIndex = 6;
            this.lblWorkOrderNumber.Text = "Work Order Number";
            this.lblWorkOrderNumber.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // frmMTS
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(278, 158);
            this.Controls.Add(this.lblWorkOrderNumber);
            this.Controls.Add(this.cbWorkOrders);
            this.Controls.Add(this.btnCancel);
            this.Controls.Add(this.btnPublish);
            this.Controls.Add(this.lblVRN);
            this.Name = "frmMTS";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "MTS Connection";
            this.ResumeLayout(false);

        }

        #endregion
        private Label lblVRN;
        private Button btnPublish;
        private Button btnCancel;
        private ComboBox cbWorkOrders;
        private Label lblWorkOrderNumber;
    }
}
