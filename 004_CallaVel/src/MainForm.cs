#region using

using System;
using System.Windows.Forms;

#endregion

#region namespace CallaVel

namespace CallaVel
{
    #region MainForm class

    public class MainForm : Form
    {
        private Button buttonSettings;

        public MainForm()
        {
            this.buttonSettings = new Button();
            this.buttonSettings.Location = new System.Drawing.Point(12, 12);
            this.buttonSettings.Size = new System.Drawing.Size(120, 23);
            this.buttonSettings.Text = "Settings...";
            this.buttonSettings.Click += new EventHandler(this.buttonSettings_Click);

            this.ClientSize = new System.Drawing.Size(260, 60);
            this.Controls.Add(this.buttonSettings);
            this.Text = "Melretro RADIUS Server";
        }

        private void buttonSettings_Click(object sender, EventArgs e)
        {
            SettingsForm form = new SettingsForm();

            form.ShowDialog(this);
        }
    }

    #endregion
}

#endregion
