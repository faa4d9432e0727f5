namespace IDTechDeviceAutoLoader
{
    partial class AugustaConfigForm
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Clean up any resources being used.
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
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.postambleCrRadioBtn = new System.Windows.Forms.RadioButton();
            this.postambleTabRadioBtn = new System.Windows.Forms.RadioButton();
            this.startLoadBtn = new System.Windows.Forms.Button();
            this.groupBox1 = new System.Windows.Forms.GroupBox();
            this.groupBox1.SuspendLayout();
            this.SuspendLayout();
            // 
            // postambleCrRadioBtn
            // 
            this.postambleCrRadioBtn.AutoSize = true;
            this.postambleCrRadioBtn.Checked = true;
            this.postambleCrRadioBtn.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.25F);
            this.postambleCrRadioBtn.Location = new System.Drawing.Point(22, 29);
            this.postambleCrRadioBtn.Name = "postambleCrRadioBtn";
            this.postambleCrRadioBtn.Size = new System.Drawing.Size(120, 20);
            this.postambleCrRadioBtn.TabIndex = 1;
            this.postambleCrRadioBtn.TabStop = true;
            this.postambleCrRadioBtn.Text = "Carriage Return";
            this.postambleCrRadioBtn.UseVisualStyleBackColor = true;
            // 
            // postambleTabRadioBtn
            // 
            this.postambleTabRadioBtn.AutoSize = true;
            this.postambleTabRadioBtn.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.25F);
            this.postambleTabRadioBtn.Location = new System.Drawing.Point(22, 57);
            this.postambleTabRadioBtn.Name = "postambleTabRadioBtn";
            this.postambleTabRadioBtn.Size = new System.Drawing.Size(51, 20);
            this.postambleTabRadioBtn.TabIndex = 2;
            this.postambleTabRadioBtn.Text = "Tab";
            this.postambleTabRadioBtn.UseVisualStyleBackColor = true;
            // 
            // startLoadBtn
            // 
            this.startLoadBtn.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.25F);
            this.startLoadBtn.Location = new System.Drawing.Point(46, 139);
            this.startLoadBtn.Name = "startLoadBtn";
            this.startLoadBtn.Size = new System.Drawing.Size(142, 32);
            this.startLoadBtn.TabIndex = 3;
            this.startLoadBtn.Text = "Start Load";
            this.startLoadBtn.UseVisualStyleBackColor = true;
            this.startLoadBtn.Click += new System.EventHandler(this.startLoadBtn_Click);
            // 
            // groupBox1
            // 
            this.groupBox1.Controls.Add(this.postambleCrRadioBtn);
            this.groupBox1.Controls.Add(this.postambleTabRadioBtn);
            this.groupBox1.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.25F);
            this.groupBox1.Location = new System.Drawing.Point(24, 23);
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.Size = new System.Drawing.Size(200, 100);
            this.groupBox1.TabIndex = 4;
            this.groupBox1.TabStop = false;
            this.groupBox1.Text = "Postamble Character";
            // 
            // AugustaConfigForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(254, 189);
            this.Controls.Add(this.groupBox1);
            this.Controls.Add(this.startLoadBtn);
            this.Name = "AugustaConfigForm";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Augusta Load Config";
            this.Load += new System.EventHandler(this.AugustaConfigForm_Load);
            this.groupBox1.ResumeLayout(false);
            this.groupBox1.PerformLayout();
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.Button startLoadBtn;
        public System.Windows.Forms.RadioButton postambleCrRadioBtn;
        public System.Windows.Forms.RadioButton postambleTabRadioBtn;
        private System.Windows.Forms.GroupBox groupBox1;
    }
}
