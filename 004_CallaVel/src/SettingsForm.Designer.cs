namespace CallaVel
{
    partial class SettingsForm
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
            this.components = new System.ComponentModel.Container();
            this.tabControl1 = new System.Windows.Forms.TabControl();
            this.tabPageService = new System.Windows.Forms.TabPage();
            this.txtUDPPacketQueueLength = new System.Windows.Forms.TextBox();
            this.buttonModifyUsernameRules = new System.Windows.Forms.Button();
            this.errors = new System.Windows.Forms.ErrorProvider(this.components);
            this.tabControl1.SuspendLayout();
            this.tabPageService.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.errors)).BeginInit();
            this.SuspendLayout();
            // 
            // tabControl1
            // 
            this.tabControl1.Controls.Add(this.tabPageService);
            this.tabControl1.Location = new System.Drawing.Point(12, 12);
            this.tabControl1.Name = "tabControl1";
            this.tabControl1.SelectedIndex = 0;
            this.tabControl1.Size = new System.Drawing.Size(360, 120);
            this.tabControl1.TabIndex = 0;
            // 
            // tabPageService
            // 
            this.tabPageService.Controls.Add(this.buttonModifyUsernameRules);
            this.tabPageService.Controls.Add(this.txtUDPPacketQueueLength);
            this.tabPageService.Location = new System.Drawing.Point(4, 22);
            this.tabPageService.Name = "tabPageService";
            this.tabPageService.Size = new System.Drawing.Size(352, 94);
            this.tabPageService.TabIndex = 0;
            this.tabPageService.Text = "Service";
            // 
            // buttonModifyUsernameRules
            // 
            this.buttonModifyUsernameRules.Location = new System.Drawing.Point(12, 12);
            this.buttonModifyUsernameRules.Name = "buttonModifyUsernameRules";
            this.buttonModifyUsernameRules.Size = new System.Drawing.Size(160, 23);
            this.buttonModifyUsernameRules.TabIndex = 0;
            this.buttonModifyUsernameRules.Text = "Modify username rules...";
            this.buttonModifyUsernameRules.Click += new System.EventHandler(this.buttonModifyUsernameRules_Click);
            // 
            // txtUDPPacketQueueLength
            // 
            this.txtUDPPacketQueueLength.Location = new System.Drawing.Point(12, 48);
            this.txtUDPPacketQueueLength.MaxLength = 5;
            this.txtUDPPacketQueueLength.Name = "txtUDPPacketQueueLength";
            this.txtUDPPacketQueueLength.Size = new System.Drawing.Size(80, 20);
            this.txtUDPPacketQueueLength.TabIndex = 1;
            this.txtUDPPacketQueueLength.Validating += new System.ComponentModel.CancelEventHandler(this.txtUDPPacketQueueLength_Validating);
            // 
            // errors
            // 
            this.errors.ContainerControl = this;
            // 
            // SettingsForm
            // 
            this.ClientSize = new System.Drawing.Size(384, 144);
            this.Controls.Add(this.tabControl1);
            this.Name = "SettingsForm";
            this.Text = "Settings";
            this.tabControl1.ResumeLayout(false);
            this.tabPageService.ResumeLayout(false);
            this.tabPageService.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.errors)).EndInit();
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.TabControl tabControl1;
        private System.Windows.Forms.TabPage tabPageService;
        private System.Windows.Forms.TextBox txtUDPPacketQueueLength;
        private System.Windows.Forms.Button buttonModifyUsernameRules;
        private System.Windows.Forms.ErrorProvider errors;
    }
}
