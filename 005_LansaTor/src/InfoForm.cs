namespace LansaTor
{
    using System.Drawing;
    using System.Windows.Forms;

    // Opened by RegWiz's "I don't know what any of this means" link. Explains the two choices on
    // the Licensing page.
    public class InfoForm : Form
    {
        internal Label InfoLabel;
        internal Button CloseButton;

        public InfoForm()
        {
            this.InitializeComponent();
        }

        private void InitializeComponent()
        {
            this.InfoLabel = new Label();
            this.CloseButton = new Button();
            base.SuspendLayout();
            this.InfoLabel.Location = new Point(12, 12);
            this.InfoLabel.Name = "infoLabel";
            this.InfoLabel.Size = new Size(368, 128);
            this.InfoLabel.Text = "Melretro runs only with a license key registered for this computer.\n\nExisting license: registers this computer again with the Melretro licensing server. Nothing needs to be typed.\n\nNew license: type your company name and the new Melretro License Key you received.\n\nBoth ways need an active internet connection.";
            this.CloseButton.DialogResult = DialogResult.OK;
            this.CloseButton.Location = new Point(301, 148);
            this.CloseButton.Name = "closeButton";
            this.CloseButton.Size = new Size(72, 23);
            this.CloseButton.Text = "OK";
            base.AcceptButton = this.CloseButton;
            base.ClientSize = new Size(386, 180);
            base.Controls.Add(this.InfoLabel);
            base.Controls.Add(this.CloseButton);
            base.FormBorderStyle = FormBorderStyle.FixedDialog;
            base.MaximizeBox = false;
            base.MinimizeBox = false;
            base.Name = "InfoForm";
            base.StartPosition = FormStartPosition.CenterParent;
            this.Text = "LansaTor";
            base.ResumeLayout(false);
        }
    }
}
