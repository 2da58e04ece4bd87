/*
 * Runs a step-by-step license registration wizard in a single form. The currentPage value picks
 * which of four group-box panels is visible. Next and Back change that value, and UpdateControls
 * hides every panel, shows the current one and sets the button states. Reaching the electronic
 * registration step runs RegisterLicense synchronously: it reads the service executable's version
 * and two hardware hashes, sends them with the entered name and key to a licensing web service,
 * then validates and saves the returned key. Finishing from the completion step can stop and
 * restart the Windows service so it picks up the new key.
 */
namespace LansaTor
{
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Drawing;
    using System.IO;
    using System.Reflection;
    using System.Runtime.CompilerServices;
    using System.Security.Principal;
    using System.ServiceProcess;
    using System.Windows.Forms;

    public partial class RegWiz : Form
    {
        /// <summary>
        /// The step currently shown. Next, Back and RegisterLicense change it, and UpdateControls
        /// reads it to choose the panel, the instruction text and the button states.
        /// </summary>
        private RegistrationStep currentPage;
        /// <summary>
        /// Panels keyed by their Name, filled once in RegWiz_Load. UpdateControls uses it only to
        /// move every panel out of view before showing the current one. Add throws on a repeated
        /// key, so each panel needs a distinct Name; here they are GroupBox1 to GroupBox4.
        /// </summary>
        private Dictionary<string, GroupBox> controlPages;
        private IContainer components;
        internal TextBox PasswordBox;
        internal GroupBox ServicePanel;
        internal Label CompletionLabel;
        internal TextBox NameBox;
        internal Label PasswordLabel;
        internal Label NameLabel;
        internal GroupBox StatusPanel;
        internal Label StatusLabel;
        internal GroupBox CredentialsPanel;
        internal GroupBox LicensePanel;
        internal LinkLabel InfoLink;
        internal RadioButton ManualOption;
        internal RadioButton AutomaticOption;
        internal Button ExitButton;
        internal Button NextButton;
        internal Button BackButton;
        internal Label InstructionLabel;
        private CheckBox ServiceCheckBox;

        [MethodImpl(MethodImplOptions.NoInlining)]
        public RegWiz()
        {
            this.controlPages = new Dictionary<string, GroupBox>();
            this.InitializeComponent();
            // Crops the 770x488 design-time client area down to the wizard's visible size, so
            // panels placed at x = 413 by InitializeComponent are out of view.
            base.Size = new Size(392, 278);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void RegWiz_Load(object sender, EventArgs e)
        {
            // The suite's common library must be in the system directory, because RegisterLicense,
            // RestartService and the Completion step all call into it.
            if (!File.Exists($@"{Environment.SystemDirectory}\Melretro.RADIUS.Common.dll"))
            {
                MessageBox.Show("You do not have the Melretro Software Suite installed on your computer.");
                // Disposing the form closes the wizard.
                base.Dispose();
            }
            // Next stays off until a radio button is chosen, and the CheckedChanged handlers turn
            // it on.
            this.NextButton.Enabled = false;
            this.BackButton.Enabled = false;
            this.controlPages.Add(this.LicensePanel.Name, this.LicensePanel);
            this.controlPages.Add(this.CredentialsPanel.Name, this.CredentialsPanel);
            this.controlPages.Add(this.StatusPanel.Name, this.StatusPanel);
            this.controlPages.Add(this.ServicePanel.Name, this.ServicePanel);
            // The wizard always opens at the licensing choice.
            this.currentPage = RegistrationStep.Licensing;
            this.UpdateControls();
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void NextButton_Click(object sender, EventArgs e)
        {
            // Steps with no case here (ElectronicRegistration and Completion) keep their value,
            // but UpdateControls below still runs again for them.
            switch (this.currentPage)
            {
                case RegistrationStep.Licensing:
                    // An existing license skips the credentials page and goes straight to
                    // registration. A new license goes through the credentials page first. If
                    // neither option is checked, the step does not change.
                    if (this.AutomaticOption.Checked)
                    {
                        this.currentPage = RegistrationStep.ElectronicRegistration;
                        break;
                    }
                    if (this.ManualOption.Checked)
                    {
                        this.currentPage = RegistrationStep.TrialDisclaimer;
                    }
                    break;

                case RegistrationStep.TrialDisclaimer:
                    // Both fields must be filled in. The early return skips UpdateControls, so the
                    // page and its input stay as they are for the user to correct.
                    if ((this.NameBox.Text == string.Empty) || (this.PasswordBox.Text == string.Empty))
                    {
                        MessageBox.Show("You must enter your company name and your new Melretro License Key to continue.");
                        return;
                    }
                    else
                    {
                        this.currentPage = RegistrationStep.ElectronicRegistration;
                    }
                    break;
            }
            this.UpdateControls();
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void BackButton_Click(object sender, EventArgs e)
        {
            // Back mirrors Next. From registration it returns to whichever page led there, chosen
            // by the same radio button. Licensing and Completion have no case, so Back leaves them
            // unchanged.
            switch (this.currentPage)
            {
                case RegistrationStep.TrialDisclaimer:
                    this.currentPage = RegistrationStep.Licensing;
                    break;

                case RegistrationStep.ElectronicRegistration:
                    if (this.AutomaticOption.Checked)
                    {
                        this.currentPage = RegistrationStep.Licensing;
                        break;
                    }
                    if (this.ManualOption.Checked)
                    {
                        this.currentPage = RegistrationStep.TrialDisclaimer;
                    }
                    break;
            }
            this.UpdateControls();
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void FinishButton_Click(object sender, EventArgs e)
        {
            // ExitButton reads "Finish" only after UpdateControls has shown the Completion step,
            // so closing the wizard earlier never touches the service.
            if ((this.ExitButton.Text == "Finish") && this.ServiceCheckBox.Checked)
            {
                // Makes the thread principal follow the Windows identity before the service is
                // controlled.
                AppDomain.CurrentDomain.SetPrincipalPolicy(PrincipalPolicy.WindowsPrincipal);
                try
                {
                    this.RestartService();
                }
                catch
                {
                    // Any failure while stopping or starting the service only produces this
                    // message. The form is disposed below in every case.
                    MessageBox.Show("Unable to restart the Melretro service. Please restart it manually.", "LansaTor");
                }
            }
            base.Dispose();
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void RestartService()
        {
            // The service name is taken from the common library's event source name setting.
            using (ServiceController controller = new ServiceController(Melretro.RADIUS.Common.Settings.EventSourceName))
            {
                if (controller.Status == ServiceControllerStatus.Running)
                {
                    controller.Stop();
                }
                // WaitForStatus with no timeout blocks until the service reports Stopped. Example:
                // a running service is stopped, waited on and then started again. An already
                // stopped service passes this line at once and is simply started.
                controller.WaitForStatus(ServiceControllerStatus.Stopped);
                controller.Start();
                controller.Dispose();
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void AutomaticOption_CheckedChanged(object sender, EventArgs e)
        {
            // Toggling either radio button enables Next. Switching from one option to the other
            // fires both handlers, and both set the same value.
            this.NextButton.Enabled = true;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void ManualOption_CheckedChanged(object sender, EventArgs e)
        {
            this.NextButton.Enabled = true;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void UpdateControls()
        {
            foreach (GroupBox box in this.controlPages.Values)
            {
                // Every panel is moved to (1000,1000), outside the 392x278 form, so only the panel
                // moved to (24,72) below is visible.
                box.Location = new Point(1000, 1000);
            }
            // On the existing-license path the name and key are cleared on every call, so
            // RegisterLicense sends empty strings for them in that case.
            if (this.AutomaticOption.Checked)
            {
                this.NameBox.Text = "";
                this.PasswordBox.Text = "";
            }
            switch (this.currentPage)
            {
                case RegistrationStep.Licensing:
                    this.InstructionLabel.Text = "Bring It";
                    this.LicensePanel.Location = new Point(24, 72);
                    this.BackButton.Enabled = false;
                    // When the user returns to this step, Next stays enabled if a choice was
                    // already made.
                    this.NextButton.Enabled = this.AutomaticOption.Checked || this.ManualOption.Checked;
                    break;

                case RegistrationStep.TrialDisclaimer:
                    this.InstructionLabel.Text = "When you try out Melretro, you may freely install and use it for 45 days on a single machine.\n\nIf you decide to continue using it after the 45 day trial period, please come back to this tool and follow our registration procedure. You may register the number of clients you have purchased ONLY.\n\nIf you register more clients than you have purchased, we will demand the purchase of these clients immediately.";
                    this.CredentialsPanel.Location = new Point(24, 72);
                    this.BackButton.Enabled = true;
                    this.NextButton.Enabled = true;
                    break;

                case RegistrationStep.ElectronicRegistration:
                    this.InstructionLabel.Text = "We will register your license one of two ways:\n\nUsing an electronic license, or we will present you with a license to fax to Melretro as an attachment.\n\nPlease note the electronic registration will not work if you do not have an active internet connection.";
                    this.StatusLabel.Text = "Contacting the Melretro licensing server, please wait...";
                    this.StatusPanel.Location = new Point(24, 72);
                    this.BackButton.Enabled = false;
                    this.NextButton.Enabled = false;
                    this.ExitButton.Enabled = false;
                    // DoEvents lets the form repaint the status text and the disabled buttons
                    // before the blocking registration call.
                    Application.DoEvents();
                    this.RegisterLicense();
                    // Runs after RegisterLicense returns, whether it succeeded or failed, so the
                    // user can always close the form. On success, the nested UpdateControls call
                    // has already shown the Completion page.
                    this.ExitButton.Enabled = true;
                    break;

                case RegistrationStep.Completion:
                    this.InstructionLabel.Text = "Thank you very much for upgrading. Please take care to protect your key, as we do not provide replacements.";
                    // The existing-license option gets the upgrade text, and the new-license
                    // option gets the trial text.
                    if (this.AutomaticOption.Checked)
                    {
                        this.CompletionLabel.Text = "Thank you very much for trying our product. Once you purchase it, we'll give you a free upgrade to the production software. Nice, right?";
                    }
                    else
                    {
                        this.CompletionLabel.Text = "Thank you very much for registering your trial of the product. You will not need to do this again.";
                    }
                    this.ServicePanel.Location = new Point(24, 72);
                    // FinishButton_Click checks for this text before restarting the service.
                    this.ExitButton.Text = "Finish";
                    using (ServiceController controller = new ServiceController(Melretro.RADIUS.Common.Settings.EventSourceName))
                    {
                        // The checkbox wording depends on whether the service is running right
                        // now. Either way, the Finish handler runs the same sequence: stop if
                        // running, then start.
                        if (controller.Status == ServiceControllerStatus.Running)
                        {
                            this.ServiceCheckBox.Text = "Reload license in service (Local Computer only)";
                        }
                        else
                        {
                            this.ServiceCheckBox.Text = "Immediately start Melretro Service (if not already running)";
                        }
                    }
                    break;
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void RegisterLicense()
        {
            // On failure, each step below writes its reason to StatusLabel, enables Back so the
            // user can go back and retry, and returns while the step is still
            // ElectronicRegistration.
            AssemblyName assemblyName;
            try
            {
                // The service executable's assembly version is sent to the licensing server along
                // with the hashes.
                assemblyName = AssemblyName.GetAssemblyName($@"{Environment.SystemDirectory}\Melretro.Radius.Server.Service.exe");
                if (assemblyName == null)
                {
                    this.StatusLabel.Text = "Cannot determine hardware footprint. Please ensure that the Melretro software suite is installed on this computer. Registration will not complete.";
                    this.BackButton.Enabled = true;
                    return;
                }
            }
            catch
            {
                this.StatusLabel.Text = "Could not determine the location of the Melretro.RADIUS.Server.Service CLR assembly. Registration will not complete.";
                this.BackButton.Enabled = true;
                return;
            }
            string oHash;
            string nHash;
            try
            {
                // Both hardware hashes, old and new, come from the common library and are sent to
                // the server together.
                oHash = Melretro.RADIUS.Common.Licensing.GetOldHardwareHash();
                nHash = Melretro.RADIUS.Common.Licensing.GetNewHardwareHash();
            }
            catch
            {
                this.StatusLabel.Text = "Unable to determine hardware footprint. Registration will not complete.";
                this.BackButton.Enabled = true;
                return;
            }
            string response = string.Empty;
            try
            {
                MelretroLicensing.LicenseWebService ws = new MelretroLicensing.LicenseWebService
                {
                    Url = "https://activation.example/service/license.asmx"
                };
                // Sends the two hashes, the entered company name and key, a product identifier and
                // the service version. The reply is either license text or an error code.
                response = ws.Register(oHash, nHash, this.NameBox.Text, this.PasswordBox.Text, "PRODUCT_ID", assemblyName.Version.ToString());
            }
            catch
            {
                this.StatusLabel.Text = "Could not contact the Melretro licensing server. Please ensure that you have a valid internet connection and try again.";
                this.BackButton.Enabled = true;
                return;
            }
            // Any non-empty reply that does not contain "Error" anywhere is treated as a license.
            // Example: "Error2" contains it and goes to the switch below. An empty reply also
            // skips this block and ends up at the default message.
            if (!string.IsNullOrEmpty(response) && (response.IndexOf("Error") == -1))
            {
                try
                {
                    // The license is checked locally before anything is written to disk.
                    if (!Melretro.RADIUS.Common.Licensing.LicenseIsValid(response))
                    {
                        this.StatusLabel.Text = "Invalid license key presented by the Melretro licensing server. Please contact Melretro support.";
                        this.BackButton.Enabled = true;
                        return;
                    }
                }
                catch
                {
                    this.StatusLabel.Text = "Unable to validate the Melretro license key. Please contact Melretro support.";
                    this.BackButton.Enabled = true;
                    return;
                }
                try
                {
                    // Passing false overwrites any existing key file instead of appending to it.
                    StreamWriter writer = new StreamWriter($@"{Environment.SystemDirectory}\MelretroLicense.key", false);
                    writer.Write(response);
                    writer.Flush();
                    writer.Close();
                }
                catch
                {
                    this.StatusLabel.Text = "Unable to write the Melretro license key to the root directory. Please make sure you have access to this volume and try again.";
                    this.BackButton.Enabled = true;
                    return;
                }
                // A successful write is the only path to the Completion step.
                this.currentPage = RegistrationStep.Completion;
                this.UpdateControls();
                return;
            }
            // The exact codes Error1 to Error3 get their own messages. Error4 and any other
            // unmatched text share the same message.
            switch (response)
            {
                case "Error1":
                    this.StatusLabel.Text = "The Melretro licensing server could not find a license that matches your inputs. Please contact support.";
                    break;

                case "Error2":
                    this.StatusLabel.Text = "The Melretro licensing server has found that someone has registered this license already. Please contact support.";
                    break;

                case "Error3":
                    this.StatusLabel.Text = "The hardware footprint required does not match the linked Melretro license. We will contact you on the next business day with a fix.";
                    break;

                case "Error4":
                    this.StatusLabel.Text = "The Melretro licensing server cannot process your registration. Please contact Melretro immediately.";
                    break;

                default:
                    this.StatusLabel.Text = "The Melretro licensing server cannot process your registration. Please contact Melretro immediately.";
                    break;
            }
            this.BackButton.Enabled = true;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void InfoLink_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            // The dialog is modal and owned by the wizard, so the wizard waits until it closes.
            new InfoForm().ShowDialog(this);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        protected override void Dispose(bool disposing)
        {
            // components holds designer-managed components, which are released together with the
            // form.
            if (disposing && (this.components != null))
            {
                this.components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Builds the controls at their design-time positions. All four panels sit at x = 413 in a
        /// 770x488 client area, which the constructor's smaller size crops, so each stays hidden
        /// until UpdateControls moves it in. PasswordBox masks the key with asterisks.
        /// ServiceCheckBox starts checked, so Finish restarts the service unless the user unticks
        /// it.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private void InitializeComponent()
        {
            this.PasswordBox = new TextBox();
            this.ServicePanel = new GroupBox();
            this.CompletionLabel = new Label();
            this.NameBox = new TextBox();
            this.PasswordLabel = new Label();
            this.NameLabel = new Label();
            this.StatusPanel = new GroupBox();
            this.StatusLabel = new Label();
            this.CredentialsPanel = new GroupBox();
            this.LicensePanel = new GroupBox();
            this.InfoLink = new LinkLabel();
            this.ManualOption = new RadioButton();
            this.AutomaticOption = new RadioButton();
            this.ExitButton = new Button();
            this.NextButton = new Button();
            this.BackButton = new Button();
            this.InstructionLabel = new Label();
            this.ServiceCheckBox = new CheckBox();
            this.ServicePanel.SuspendLayout();
            this.StatusPanel.SuspendLayout();
            this.CredentialsPanel.SuspendLayout();
            this.LicensePanel.SuspendLayout();
            base.SuspendLayout();
            this.PasswordBox.Location = new Point(104, 64);
            this.PasswordBox.Name = "Key";
            this.PasswordBox.PasswordChar = '*';
            this.PasswordBox.Size = new Size(160, 20);
            this.PasswordBox.TabIndex = 3;
            this.ServicePanel.Controls.Add(this.ServiceCheckBox);
            this.ServicePanel.Controls.Add(this.CompletionLabel);
            this.ServicePanel.Location = new Point(413, 372);
            this.ServicePanel.Name = "GroupBox4";
            this.ServicePanel.Size = new Size(336, 104);
            this.ServicePanel.TabIndex = 23;
            this.ServicePanel.TabStop = false;
            this.ServicePanel.Text = "Thank you";
            this.CompletionLabel.Location = new Point(29, 25);
            this.CompletionLabel.Name = "Label3";
            this.CompletionLabel.Size = new Size(280, 40);
            this.CompletionLabel.TabIndex = 0;
            this.CompletionLabel.Text = "Thank you for registering.";
            this.NameBox.Location = new Point(104, 32);
            this.NameBox.Name = "CompanyName";
            this.NameBox.Size = new Size(160, 20);
            this.NameBox.TabIndex = 2;
            this.PasswordLabel.Location = new Point(32, 64);
            this.PasswordLabel.Name = "Label4";
            this.PasswordLabel.Size = new Size(64, 16);
            this.PasswordLabel.TabIndex = 1;
            this.PasswordLabel.Text = "New Melretro Key: ";
            this.PasswordLabel.TextAlign = ContentAlignment.MiddleRight;
            this.NameLabel.Location = new Point(32, 32);
            this.NameLabel.Name = "Label1";
            this.NameLabel.Size = new Size(64, 16);
            this.NameLabel.TabIndex = 0;
            this.NameLabel.Text = "Company name: ";
            this.NameLabel.TextAlign = ContentAlignment.MiddleRight;
            this.StatusPanel.Controls.Add(this.StatusLabel);
            this.StatusPanel.Location = new Point(413, 252);
            this.StatusPanel.Name = "GroupBox2";
            this.StatusPanel.Size = new Size(336, 104);
            this.StatusPanel.TabIndex = 22;
            this.StatusPanel.TabStop = false;
            this.StatusPanel.Text = "Electronic Registration";
            this.StatusLabel.Location = new Point(32, 40);
            this.StatusLabel.Name = "Label2";
            this.StatusLabel.Size = new Size(280, 40);
            this.StatusLabel.TabIndex = 0;
            this.StatusLabel.Text = "Please wait...";
            this.CredentialsPanel.Controls.Add(this.PasswordBox);
            this.CredentialsPanel.Controls.Add(this.NameBox);
            this.CredentialsPanel.Controls.Add(this.PasswordLabel);
            this.CredentialsPanel.Controls.Add(this.NameLabel);
            this.CredentialsPanel.Location = new Point(413, 132);
            this.CredentialsPanel.Name = "GroupBox3";
            this.CredentialsPanel.Size = new Size(336, 104);
            this.CredentialsPanel.TabIndex = 21;
            this.CredentialsPanel.TabStop = false;
            this.CredentialsPanel.Text = "Trial Disclaimer";
            this.LicensePanel.Controls.Add(this.InfoLink);
            this.LicensePanel.Controls.Add(this.ManualOption);
            this.LicensePanel.Controls.Add(this.AutomaticOption);
            this.LicensePanel.Location = new Point(413, 12);
            this.LicensePanel.Name = "GroupBox1";
            this.LicensePanel.Size = new Size(336, 104);
            this.LicensePanel.TabIndex = 20;
            this.LicensePanel.TabStop = false;
            this.LicensePanel.Text = "Licensing";
            this.InfoLink.Location = new Point(32, 80);
            this.InfoLink.Name = "lnk_NoLicense";
            this.InfoLink.Size = new Size(192, 16);
            this.InfoLink.TabIndex = 17;
            this.InfoLink.TabStop = true;
            this.InfoLink.Text = "I don't know what any of this means";
            this.InfoLink.LinkClicked += new LinkLabelLinkClickedEventHandler(this.InfoLink_LinkClicked);
            this.ManualOption.Location = new Point(32, 48);
            this.ManualOption.Name = "NewLicense";
            this.ManualOption.Size = new Size(136, 24);
            this.ManualOption.TabIndex = 11;
            this.ManualOption.Text = "New license";
            this.ManualOption.CheckedChanged += new EventHandler(this.ManualOption_CheckedChanged);
            this.AutomaticOption.Location = new Point(32, 24);
            this.AutomaticOption.Name = "Upgrade";
            this.AutomaticOption.Size = new Size(136, 24);
            this.AutomaticOption.TabIndex = 12;
            this.AutomaticOption.Text = "Existing license";
            this.AutomaticOption.CheckedChanged += new EventHandler(this.AutomaticOption_CheckedChanged);
            this.ExitButton.DialogResult = DialogResult.Cancel;
            this.ExitButton.Location = new Point(301, 212);
            this.ExitButton.Name = "nextButton";
            this.ExitButton.Size = new Size(72, 23);
            this.ExitButton.TabIndex = 19;
            this.ExitButton.Text = "Next";
            this.ExitButton.Click += new EventHandler(this.FinishButton_Click);
            this.NextButton.Location = new Point(213, 212);
            this.NextButton.Name = "agreeButton";
            this.NextButton.Size = new Size(72, 23);
            this.NextButton.TabIndex = 17;
            this.NextButton.Text = "Agree";
            this.NextButton.Click += new EventHandler(this.NextButton_Click);
            this.BackButton.Location = new Point(125, 212);
            this.BackButton.Name = "finButton";
            this.BackButton.Size = new Size(72, 23);
            this.BackButton.TabIndex = 18;
            this.BackButton.Text = "Finish";
            this.BackButton.Click += new EventHandler(this.BackButton_Click);
            this.InstructionLabel.Location = new Point(21, 12);
            this.InstructionLabel.Name = "infoLabel";
            this.InstructionLabel.Size = new Size(368, 56);
            this.InstructionLabel.TabIndex = 16;
            this.InstructionLabel.Text = "Bring it.";
            this.ServiceCheckBox.AutoSize = true;
            this.ServiceCheckBox.Checked = true;
            this.ServiceCheckBox.CheckState = CheckState.Checked;
            this.ServiceCheckBox.Location = new Point(32, 69);
            this.ServiceCheckBox.Name = "checkBox1";
            this.ServiceCheckBox.Size = new Size(80, 17);
            this.ServiceCheckBox.TabIndex = 1;
            this.ServiceCheckBox.Text = "Restart the Melretro service";
            this.ServiceCheckBox.UseVisualStyleBackColor = true;
            base.AutoScaleMode = AutoScaleMode.Inherit;
            base.ClientSize = new Size(770, 488);
            base.Controls.Add(this.ServicePanel);
            base.Controls.Add(this.StatusPanel);
            base.Controls.Add(this.CredentialsPanel);
            base.Controls.Add(this.LicensePanel);
            base.Controls.Add(this.ExitButton);
            base.Controls.Add(this.NextButton);
            base.Controls.Add(this.BackButton);
            base.Controls.Add(this.InstructionLabel);
            base.FormBorderStyle = FormBorderStyle.FixedSingle;
            base.HelpButton = true;
            base.MaximizeBox = false;
            base.MinimizeBox = false;
            base.Name = "RegWiz";
            base.StartPosition = FormStartPosition.CenterScreen;
            this.Text = "LansaTor";
            base.Load += new EventHandler(this.RegWiz_Load);
            this.ServicePanel.ResumeLayout(false);
            this.ServicePanel.PerformLayout();
            this.StatusPanel.ResumeLayout(false);
            this.CredentialsPanel.ResumeLayout(false);
            this.CredentialsPanel.PerformLayout();
            this.LicensePanel.ResumeLayout(false);
            base.ResumeLayout(false);
        }
    }
}
