using System;
using System.Data;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using NorreLio.Integration.Configuration;
using Xunit;

namespace NorreLio.Integration.Tests
{
    public class SettingsTests
    {
        private static readonly string SettingsFile = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Brightledger", "IntServerSet2013.xml");

        [Fact]
        public void SettingsFileRoundTripKeepsValuesEncrypted()
        {
            string name = "RoundTrip " + Guid.NewGuid().ToString("N");
            Settings settings = new Settings(Settings.ObberenApplication.Integration);
            settings.Add(new Setting(name) { ServerName = "127.0.0.1", DatabaseName = "Books", Port = 4321, Username = "sa", Password = "Sécret;1 ", ObberenUser = "Clerk", InstallationKey = "KEY-1", ActivationPassword = "Act1", Active = true });
            settings.SaveSettings();
            try
            {
                Setting back = new Settings(Settings.ObberenApplication.Integration).GetDetail(name);
                // A password with an accent, a semicolon and a trailing space comes back whole, and the connection takes it as one value.
                Assert.Equal(new object[] { "127.0.0.1", "Books", 4321, "sa", "Sécret;1 ", "Clerk", "KEY-1", "Act1", true },
                    new object[] { back.ServerName, back.DatabaseName, back.Port, back.Username, back.Password, back.ObberenUser, back.InstallationKey, back.ActivationPassword, back.Active });
                Assert.Equal("Sécret;1 ", new System.Data.SqlClient.SqlConnectionStringBuilder(back.GetConnectionString()).Password);

                SettingSets file = new SettingSets();
                file.ReadXml(SettingsFile, XmlReadMode.IgnoreSchema);
                SettingSets.SettingRow row = file.Setting.Rows.Cast<SettingSets.SettingRow>().Single(r => r.Name == name);
                Assert.Equal(4321, row.PortNumber);
                Assert.NotEqual("Sécret;1 ", row.Password);
                Assert.NotEqual("127.0.0.1", row.ServerName);
            }
            finally
            {
                settings.Remove(name);
                settings.SaveSettings();
            }
        }

        [Fact]
        public void PickerAddsEditsChoosesAndRemovesASetting()
        {
            string name = "Picked " + Guid.NewGuid().ToString("N");
            using (frmSettingPicker picker = new frmSettingPicker())
            {
                picker.Show();
                Find<Button>(picker, "btnNew").PerformClick();
                Find<TextBox>(picker, "txtName").Text = name;
                Find<TextBox>(picker, "txtServerName").Text = "127.0.0.1";
                Find<NumericUpDown>(picker, "numPort").Value = 4321;
                Find<TextBox>(picker, "txtPassword").Text = "pw";
                Find<Button>(picker, "btnSave").PerformClick();
                Setting saved = new Settings(Settings.ObberenApplication.Integration).GetDetail(name);
                Assert.Equal(4321, saved.Port);
                Assert.Equal("pw", saved.Password);

                // The saved setting stays selected, so saving again edits it.
                Find<TextBox>(picker, "txtServerName").Text = "localhost";
                Find<Button>(picker, "btnSave").PerformClick();
                Settings reloaded = new Settings(Settings.ObberenApplication.Integration);
                Assert.Equal("localhost", reloaded.GetDetail(name).ServerName);
                Assert.Single(reloaded.SettingList.Keys, k => k == name);

                Find<Button>(picker, "btnOK").PerformClick();
                Assert.Equal(DialogResult.OK, picker.DialogResult);
                Assert.Equal(name, picker.SelectedSettingName);
            }

            using (frmSettingPicker picker = new frmSettingPicker())
            {
                picker.Show();
                Find<ListBox>(picker, "lstSettings").SelectedItem = name;
                Assert.Equal("localhost", Find<TextBox>(picker, "txtServerName").Text);
                Find<Button>(picker, "btnRemove").PerformClick();
                Assert.False(new Settings(Settings.ObberenApplication.Integration).Exists(name));
                Assert.DoesNotContain(name, Find<ListBox>(picker, "lstSettings").Items.Cast<string>());
            }
        }

        private static T Find<T>(Form form, string name) where T : Control
        {
            return (T)form.Controls.Find(name, true).Single();
        }
    }
}
