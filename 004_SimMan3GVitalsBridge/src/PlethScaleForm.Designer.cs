namespace SimMan3GVitalsBridge
{
    partial class PlethScaleForm
    {

        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
#region Windows Form Designer generated code

        private void InitializeComponent()
        {
            this.scaleUD = new System.Windows.Forms.NumericUpDown();
            this.label1 = new System.Windows.Forms.Label();
            this.continueBtn = new System.Windows.Forms.Button();
            this.label2 = new System.Windows.Forms.Label();
            this.label3 = new System.Windows.Forms.Label();
            ((System.ComponentModel.ISupportInitialize)(this.scaleUD)).BeginInit();
            this.SuspendLayout();
            // 
            // scaleUD
            // 
            this.scaleUD.Font = new System.Drawing.Font("Microsoft Sans Serif", 14.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.scaleUD.Location = new System.Drawing.Point(298, 17);
            this.scaleUD.Maximum = new decimal(new int[] {
            10,
            0,
            0,
            0});
            this.scaleUD.Name = "scaleUD";
            this.scaleUD.Size = new System.Drawing.Size(40, 29);
            this.scaleUD.TabIndex = 27;
            this.scaleUD.Value = new decimal(new int[] {
            4,
            0,
            0,
            0});
            this.scaleUD.ValueChanged += new System.EventHandler(this.scaleUD_ValueChanged);
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Font = new System.Drawing.Font("Microsoft Sans Serif", 15.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label1.Location = new System.Drawing.Point(12, 18);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(288, 25);
            this.label1.TabIndex = 28;
            this.label1.Text = "Pleth waveform scale factor: ";
            // 
            // continueBtn
            // 
            this.continueBtn.Font = new System.Drawing.Font("Microsoft Sans Serif", 14.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.continueBtn.Location = new System.Drawing.Point(120, 107);
            this.continueBtn.Name = "continueBtn";
            this.continueBtn.Size = new System.Drawing.Size(110, 40);
            this.continueBtn.TabIndex = 29;
            this.continueBtn.Text = "Continue";
            this.continueBtn.UseVisualStyleBackColor = true;
            this.continueBtn.Click += new System.EventHandler(this.continueBtn_Click);
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label2.Location = new System.Drawing.Point(8, 78);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(341, 15);
            this.label2.TabIndex = 30;
            this.label2.Text = "Note: Most oximeters are compatible with a scaling factor of 4";
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label3.Location = new System.Drawing.Point(32, 63);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(268, 15);
            this.label3.TabIndex = 31;
            this.label3.Text = " Adjust this value to scale pleth waveform height.";
            // 
            // PlethScaleForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(351, 148);
            this.Controls.Add(this.label3);
            this.Controls.Add(this.scaleUD);
            this.Controls.Add(this.label2);
            this.Controls.Add(this.continueBtn);
            this.Controls.Add(this.label1);
            this.Name = "PlethScaleForm";
            this.Text = "SpO2 Calibration: Pleth Scaling";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.PlethScaleForm_FormClosing);
            ((System.ComponentModel.ISupportInitialize)(this.scaleUD)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

#endregion

        private System.Windows.Forms.NumericUpDown scaleUD;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.Button continueBtn;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.Label label3;

    
    }
}
