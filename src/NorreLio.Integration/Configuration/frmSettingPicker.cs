/*
 * Provides a dialog that edits the saved connection settings and returns the chosen one. The form
 * keeps one Settings object for the integration, and the list shows its names; selecting a name
 * copies that setting into the fields. Save and Remove change the Settings object, write it out at
 * once with SaveSettings and rebuild the list through LoadList. New clears the selection so that
 * the next Save adds a setting instead of replacing one. The caller shows the form modally and
 * reads SelectedSettingName when the result is OK.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using NorreLio.Classes;

namespace NorreLio.Integration.Configuration
{
    /// <summary>
    /// Lists the integration's named settings and lets the user add, edit and remove them; every
    /// change is saved at once. OK returns the selected name in SelectedSettingName.
    /// </summary>
    public class frmSettingPicker : Form
    {
        /// <summary>
        /// The only store the form reads and writes; the list, the field values and every save go
        /// through this one object.
        /// </summary>
        private readonly Settings settings = new Settings(Settings.ObberenApplication.Integration);

        private ListBox lstSettings = new ListBox();
        private TextBox txtName = new TextBox();
        private TextBox txtServerName = new TextBox();
        private TextBox txtDatabaseName = new TextBox();
        private NumericUpDown numPort = new NumericUpDown();
        private TextBox txtUsername = new TextBox();
        private TextBox txtPassword = new TextBox();
        private TextBox txtObberenUser = new TextBox();
        private TextBox txtInstallationKey = new TextBox();
        private TextBox txtActivationPassword = new TextBox();
        private CheckBox chkActive = new CheckBox();
        private Button btnNew = new Button();
        private Button btnSave = new Button();
        private Button btnRemove = new Button();
        private Button btnOK = new Button();
        private Button btnCancel = new Button();

        /// <summary>
        /// Stays empty unless OK is accepted with an item selected.
        /// </summary>
        public string SelectedSettingName { get; private set; } = string.Empty;

        public frmSettingPicker()
        {
            this.Text = "Settings";
            this.ClientSize = new Size(520, 330);
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.StartPosition = FormStartPosition.CenterParent;
            this.MaximizeBox = false;
            this.MinimizeBox = false;

            lstSettings.Name = "lstSettings";
            lstSettings.SetBounds(10, 10, 170, 270);
            lstSettings.SelectedIndexChanged += lstSettings_SelectedIndexChanged;
            // Double-clicking an item accepts it as OK; with no item selected btnOK_Click returns
            // and the dialog stays open.
            lstSettings.DoubleClick += btnOK_Click;
            this.Controls.Add(lstSettings);

            // Fields stack down from this offset, each 28 pixels below the last: the nine fields
            // start at 10, 38, 66 and so on, leaving top at 262 for the Active box, which ends
            // above the button row at 292.
            int top = 10;
            AddField("Name", txtName, "txtName", ref top);
            AddField("Server", txtServerName, "txtServerName", ref top);
            AddField("Database", txtDatabaseName, "txtDatabaseName", ref top);
            // Maximum is raised before Value is set, because a NumericUpDown starts with a maximum
            // of 100 and would reject 1433 with ArgumentOutOfRangeException.
            numPort.Maximum = 65535;
            numPort.Value = 1433;
            AddField("Port", numPort, "numPort", ref top);
            AddField("Username", txtUsername, "txtUsername", ref top);
            // Only the two password boxes mask their text.
            txtPassword.UseSystemPasswordChar = true;
            AddField("Password", txtPassword, "txtPassword", ref top);
            AddField("User", txtObberenUser, "txtObberenUser", ref top);
            AddField("Installation key", txtInstallationKey, "txtInstallationKey", ref top);
            txtActivationPassword.UseSystemPasswordChar = true;
            AddField("Activation password", txtActivationPassword, "txtActivationPassword", ref top);
            chkActive.Name = "chkActive";
            chkActive.Text = "Active";
            chkActive.Checked = true;
            chkActive.SetBounds(310, top, 200, 22);
            this.Controls.Add(chkActive);

            AddButton(btnNew, "btnNew", "&New", 10, btnNew_Click);
            AddButton(btnSave, "btnSave", "&Save", 95, btnSave_Click);
            AddButton(btnRemove, "btnRemove", "&Remove", 180, btnRemove_Click);
            AddButton(btnOK, "btnOK", "OK", 350, btnOK_Click);
            // Cancel needs no handler: its DialogResult closes the modal dialog, and CancelButton
            // makes Escape press it.
            AddButton(btnCancel, "btnCancel", "Cancel", 435, null);
            btnCancel.DialogResult = DialogResult.Cancel;
            // Enter in any field presses OK, which closes the dialog only when a setting is
            // selected.
            this.AcceptButton = btnOK;
            this.CancelButton = btnCancel;

            LoadList(string.Empty);
        }

        /// <summary>
        /// top is advanced by the row height after each field, so the next call lays out below it.
        /// </summary>
        private void AddField(string caption, Control field, string name, ref int top)
        {
            Label label = new Label();
            label.Text = caption;
            label.SetBounds(190, top + 3, 115, 20);
            field.Name = name;
            field.SetBounds(310, top, 200, 22);
            this.Controls.Add(label);
            this.Controls.Add(field);
            top += 28;
        }

        private void AddButton(Button button, string name, string text, int left, EventHandler click)
        {
            button.Name = name;
            button.Text = text;
            button.SetBounds(left, 292, 80, 28);
            if (click != null)
            {
                button.Click += click;
            }
            this.Controls.Add(button);
        }

        /// <summary>
        /// Rebuilds the list from the Settings keys in their enumeration order and reselects
        /// selectName only when settings.Exists confirms it. The selection change fills the fields;
        /// with no selection the fields are reset to their defaults instead.
        /// </summary>
        private void LoadList(string selectName)
        {
            lstSettings.Items.Clear();
            foreach (string name in settings.SettingList.Keys)
            {
                lstSettings.Items.Add(name);
            }

            // Setting SelectedItem raises SelectedIndexChanged, which copies the chosen setting
            // into the fields.
            lstSettings.SelectedItem = settings.Exists(selectName) ? selectName : null;
            if (lstSettings.SelectedItem == null)
            {
                ClearFields();
            }
        }

        /// <summary>
        /// Resets the fields to the values a new setting starts with: blank text, port 1433 and
        /// Active checked.
        /// </summary>
        private void ClearFields()
        {
            foreach (TextBox field in new[] { txtName, txtServerName, txtDatabaseName, txtUsername, txtPassword, txtObberenUser, txtInstallationKey, txtActivationPassword })
            {
                field.Clear();
            }

            numPort.Value = 1433;
            chkActive.Checked = true;
        }

        private void lstSettings_SelectedIndexChanged(object sender, EventArgs e)
        {
            // When nothing is selected or GetDetail returns null, the fields keep whatever they
            // held.
            Setting setting = lstSettings.SelectedItem == null ? null : settings.GetDetail((string)lstSettings.SelectedItem);
            if (setting == null)
            {
                return;
            }

            txtName.Text = setting.Name;
            txtServerName.Text = setting.ServerName;
            txtDatabaseName.Text = setting.DatabaseName;
            // The stored port must lie within the control's range of 0 to 65535, or this
            // assignment throws.
            numPort.Value = setting.Port;
            txtUsername.Text = setting.Username;
            txtPassword.Text = setting.Password;
            txtObberenUser.Text = setting.ObberenUser;
            txtInstallationKey.Text = setting.InstallationKey;
            txtActivationPassword.Text = setting.ActivationPassword;
            chkActive.Checked = setting.Active;
        }

        private void btnNew_Click(object sender, EventArgs e)
        {
            // Clearing the selection makes the next Save take the add path; the
            // SelectedIndexChanged this raises finds no item, which leaves the fields to
            // ClearFields.
            lstSettings.SelectedItem = null;
            ClearFields();
            txtName.Focus();
        }

        /// <summary>
        /// Saves the fields as the selected setting (renaming it when the name changed), or as a
        /// new one when none is selected.
        /// </summary>
        private void btnSave_Click(object sender, EventArgs e)
        {
            try
            {
                string name = txtName.Text.Trim();
                if (name.Length == 0)
                {
                    throw new InvalidUserOperationException("A setting needs a name.");
                }

                Setting setting = new Setting(name);
                setting.ServerName = txtServerName.Text.Trim();
                setting.DatabaseName = txtDatabaseName.Text.Trim();
                setting.Port = (int)numPort.Value;
                setting.Username = txtUsername.Text.Trim();
                // The two passwords are kept exactly as typed, while every other text field is
                // trimmed.
                setting.Password = txtPassword.Text;
                setting.ObberenUser = txtObberenUser.Text.Trim();
                setting.InstallationKey = txtInstallationKey.Text.Trim();
                setting.ActivationPassword = txtActivationPassword.Text;
                setting.Active = chkActive.Checked;

                // The list selection, not the name field, decides whether this saves a new setting
                // or replaces the selected one.
                string selected = (string)lstSettings.SelectedItem;
                if (selected == null)
                {
                    settings.Add(setting);
                }
                else
                {
                    // A rename removes the old name first. The new name is checked against the
                    // others only in this case, since saving under the same name just replaces
                    // that setting.
                    if (selected != name)
                    {
                        if (settings.Exists(name))
                        {
                            throw new InvalidUserOperationException("This connection name already exists.");
                        }
                        settings.Remove(selected);
                    }
                    settings.Update(setting);
                }

                // The change is saved before the list is rebuilt, and LoadList then reselects the
                // saved name.
                settings.SaveSettings();
                LoadList(name);
            }
            catch (Exception ex)
            {
                // Both validation messages and any failure from Settings reach the user here as a
                // warning, and the list is not reloaded.
                MessageBox.Show(this, ex.Message, this.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
        }

        private void btnRemove_Click(object sender, EventArgs e)
        {
            // Nothing happens without a selection, and there is no confirmation before the removal
            // is saved.
            string selected = (string)lstSettings.SelectedItem;
            if (selected == null)
            {
                return;
            }

            try
            {
                settings.Remove(selected);
                settings.SaveSettings();
                // After a removal nothing is selected, so the fields are cleared.
                LoadList(string.Empty);
            }
            catch (Exception ex)
            {
                MessageBox.Show(this, ex.Message, this.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
        }

        private void btnOK_Click(object sender, EventArgs e)
        {
            if (lstSettings.SelectedItem == null)
            {
                return;
            }

            SelectedSettingName = (string)lstSettings.SelectedItem;
            // Assigning DialogResult closes the modal form and returns OK to the caller.
            this.DialogResult = DialogResult.OK;
        }
    }
}
