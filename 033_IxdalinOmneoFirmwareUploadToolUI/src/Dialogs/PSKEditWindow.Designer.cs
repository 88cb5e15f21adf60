namespace Ixdalin.Omneo.FirmwareUploadTool.UI.Dialogs
{
    partial class PSKEditWindow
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
            this.m_tbName = new System.Windows.Forms.TextBox();
            this.lblName = new System.Windows.Forms.Label();
            this.m_tbPassword = new System.Windows.Forms.TextBox();
            this.lblPW = new System.Windows.Forms.Label();
            this.m_btnOK = new System.Windows.Forms.Button();
            this.m_btnCancel = new System.Windows.Forms.Button();
            this.m_tbConfirmPW = new System.Windows.Forms.TextBox();
            this.lblConfirmPW = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // m_tbName
            // 
            this.m_tbName.Location = new System.Drawing.Point(122, 22);
            this.m_tbName.Name = "m_tbName";
            this.m_tbName.Size = new System.Drawing.Size(520, 20);
            this.m_tbName.TabIndex = 0;
            this.m_tbName.TextChanged += new System.EventHandler(this.EnableDisableOK);
            // 
            // lblName
            // 
            this.lblName.AutoSize = true;
            this.lblName.ImeMode = System.Windows.Forms.ImeMode.NoControl;
            this.lblName.Location = new System.Drawing.Point(16, 25);
            this.lblName.Name = "lblName";
            this.lblName.Size = new System.Drawing.Size(58, 13);
            this.lblName.TabIndex = 5;
            this.lblName.Text = "User name";
            this.lblName.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // m_tbPassword
            // 
            this.m_tbPassword.Location = new System.Drawing.Point(122, 48);
            this.m_tbPassword.Name = "m_tbPassword";
            this.m_tbPassword.Size = new System.Drawing.Size(520, 20);
            this.m_tbPassword.TabIndex = 1;
            this.m_tbPassword.UseSystemPasswordChar = true;
            this.m_tbPassword.TextChanged += new System.EventHandler(this.EnableDisableOK);
            // 
            // lblPW
            // 
            this.lblPW.AutoSize = true;
            this.lblPW.ImeMode = System.Windows.Forms.ImeMode.NoControl;
            this.lblPW.Location = new System.Drawing.Point(16, 51);
            this.lblPW.Name = "lblPW";
            this.lblPW.Size = new System.Drawing.Size(62, 13);
            this.lblPW.TabIndex = 0;
            this.lblPW.Text = "Passphrase";
            this.lblPW.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // m_btnOK
            // 
            this.m_btnOK.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.m_btnOK.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.m_btnOK.Location = new System.Drawing.Point(477, 117);
            this.m_btnOK.Name = "m_btnOK";
            this.m_btnOK.Size = new System.Drawing.Size(75, 23);
            this.m_btnOK.TabIndex = 3;
            this.m_btnOK.Text = "&OK";
            this.m_btnOK.UseVisualStyleBackColor = true;
            // 
            // m_btnCancel
            // 
            this.m_btnCancel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.m_btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.m_btnCancel.Location = new System.Drawing.Point(567, 117);
            this.m_btnCancel.Name = "m_btnCancel";
            this.m_btnCancel.Size = new System.Drawing.Size(75, 23);
            this.m_btnCancel.TabIndex = 4;
            this.m_btnCancel.Text = "&Cancel";
            this.m_btnCancel.UseVisualStyleBackColor = true;
            // 
            // m_tbConfirmPW
            // 
            this.m_tbConfirmPW.Location = new System.Drawing.Point(122, 74);
            this.m_tbConfirmPW.Name = "m_tbConfirmPW";
            this.m_tbConfirmPW.Size = new System.Drawing.Size(520, 20);
            this.m_tbConfirmPW.TabIndex = 2;
            this.m_tbConfirmPW.UseSystemPasswordChar = true;
            this.m_tbConfirmPW.TextChanged += new System.EventHandler(this.EnableDisableOK);
            // 
            // lblConfirmPW
            // 
            this.lblConfirmPW.AutoSize = true;
            this.lblConfirmPW.ImeMode = System.Windows.Forms.ImeMode.NoControl;
            this.lblConfirmPW.Location = new System.Drawing.Point(16, 77);
            this.lblConfirmPW.Name = "lblConfirmPW";
            this.lblConfirmPW.Size = new System.Drawing.Size(100, 13);
            this.lblConfirmPW.TabIndex = 14;
            this.lblConfirmPW.Text = "Confirm Passphrase";
            this.lblConfirmPW.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // PSKEditWindow
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.m_btnCancel;
            this.ClientSize = new System.Drawing.Size(660, 158);
            this.Controls.Add(this.m_tbConfirmPW);
            this.Controls.Add(this.lblConfirmPW);
            this.Controls.Add(this.m_btnCancel);
            this.Controls.Add(this.m_btnOK);
            this.Controls.Add(this.m_tbPassword);
            this.Controls.Add(this.lblPW);
            this.Controls.Add(this.m_tbName);
            this.Controls.Add(this.lblName);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "PSKEditWindow";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Security user";
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.TextBox m_tbName;
        private System.Windows.Forms.Label lblName;
        private System.Windows.Forms.TextBox m_tbPassword;
        private System.Windows.Forms.Label lblPW;
        private System.Windows.Forms.Button m_btnOK;
        private System.Windows.Forms.Button m_btnCancel;
        private System.Windows.Forms.TextBox m_tbConfirmPW;
        private System.Windows.Forms.Label lblConfirmPW;
    }
}
