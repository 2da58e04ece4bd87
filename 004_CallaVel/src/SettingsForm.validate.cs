/*
 * Checks the UDP packet queue length box on the settings form and opens the username rules dialog.
 * A non-integer entry switches to the service tab, shows an error and holds focus.
 */
#region using

using System;
using System.ComponentModel;
using System.Windows.Forms;

using Melretro.RADIUS.Common;

#endregion

#region namespace CallaVel

namespace CallaVel
{
    #region SettingsForm class

    public partial class SettingsForm : Form
    {
        private void txtUDPPacketQueueLength_Validating(object sender, CancelEventArgs e)
        {
            string error;

            // Only int parsing is checked, so empty text fails.
            if (!int.TryParse(this.txtUDPPacketQueueLength.Text, out int result))
            {
                this.tabControl1.SelectedTab = this.tabPageService;

                error = "UDP packet queue length should contain maximum 5 numbers";

                // Replaces any earlier Tag text.
                this.errors.Tag = error + Environment.NewLine;

                this.errors.SetError(txtUDPPacketQueueLength, error);

                // Keeps focus in the box until fixed.
                e.Cancel = true;
            }
            else
            {
                this.errors.SetError(txtUDPPacketQueueLength, string.Empty);
            }
        }

        private void buttonModifyUsernameRules_Click(object sender, EventArgs e)
        {
            // ShowDialog blocks; using disposes afterward.
            using (UserNameRulesForm form = new UserNameRulesForm())
            {
                form.ShowDialog();
            }
        }
    }

    #endregion
}

#endregion
