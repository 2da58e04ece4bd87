#region using

using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;

using Melretro.RADIUS.Common;

#endregion

#region namespace CallaVel

namespace CallaVel
{
    #region UserNameRulesForm class

    public class UserNameRulesForm : Form
    {
        private DataGridView gridRules;
        private Button buttonAdd;
        private Button buttonSave;
        private BindingList<Settings.UserNameException> rules;

        public UserNameRulesForm()
        {
            this.gridRules = new DataGridView();
            this.gridRules.Dock = DockStyle.Fill;
            // One row a rule, edited in the settings' own list. The Delete key removes the selected
            // rows from the list itself, as Mono's grid fails to delete several; rules are added
            // with the Add button, as Mono's grid fails on its own new row.
            this.rules = new BindingList<Settings.UserNameException>(Settings.Instance.Radius.UserNameExceptions);
            this.gridRules.AllowUserToAddRows = false;
            this.gridRules.AllowUserToDeleteRows = false;
            this.gridRules.KeyDown += new KeyEventHandler(this.gridRules_KeyDown);
            this.gridRules.DataSource = this.rules;

            this.buttonAdd = new Button();
            this.buttonAdd.Dock = DockStyle.Bottom;
            this.buttonAdd.Text = "Add";
            this.buttonAdd.Click += new EventHandler(this.buttonAdd_Click);

            this.buttonSave = new Button();
            this.buttonSave.Dock = DockStyle.Bottom;
            this.buttonSave.Text = "Save";
            this.buttonSave.Click += new EventHandler(this.buttonSave_Click);

            this.ClientSize = new System.Drawing.Size(640, 240);
            this.Controls.Add(this.gridRules);
            this.Controls.Add(this.buttonAdd);
            this.Controls.Add(this.buttonSave);
            this.Text = "Username rules";
        }

        private void buttonAdd_Click(object sender, EventArgs e)
        {
            this.rules.AddNew();
        }

        private void gridRules_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.KeyCode != Keys.Delete)
            {
                return;
            }
            var selected = new List<Settings.UserNameException>();
            foreach (DataGridViewRow row in this.gridRules.SelectedRows)
            {
                selected.Add((Settings.UserNameException)row.DataBoundItem);
            }
            foreach (var rule in selected)
            {
                this.rules.Remove(rule);
            }
        }

        private void buttonSave_Click(object sender, EventArgs e)
        {
            Settings.Instance.Save();

            this.Close();
        }
    }

    #endregion
}

#endregion
