#region using

using System.Windows.Forms;

#endregion

#region namespace CallaVel

namespace CallaVel
{
    #region SettingsForm class

    public partial class SettingsForm : Form
    {
        public SettingsForm()
        {
            InitializeComponent();
        }
    }

    #endregion
}

#endregion
