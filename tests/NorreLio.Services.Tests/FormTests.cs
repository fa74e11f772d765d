using System;
using System.Diagnostics;
using System.IO;
using System.Windows.Forms;
using NorreLio.Integration.Tests;
using ObberenTest;
using Xunit;

namespace NorreLio.Services.Tests
{
    /// <summary>
    /// The tester window driven as a user drives it: a setting, a type and a file, then a post
    /// button. Needs a display (Xvfb).
    /// </summary>
    public sealed class FormTests : IDisposable
    {
        private readonly TestCompany company = new TestCompany();
        private readonly frmMain form = new frmMain();
        private readonly string file = Path.GetTempFileName();

        public FormTests()
        {
            Private.Call(form, "frmMain_Load", form, EventArgs.Empty);
            Control("txtSettingName").Text = company.SettingName;
        }

        private Control Control(string name)
        {
            return (Control)Private.GetField(form, name);
        }

        private string Post(string button)
        {
            Private.Call(form, "btnPost_Click", Control(button), EventArgs.Empty);
            return Control("rtxtResults").Text;
        }

        [Fact]
        public void WindowStartsWithItsTypesAndClearEmptiesTheChoice()
        {
            ComboBox types = (ComboBox)Control("cboDocumentTypes");
            Assert.Equal("Version: V1.0.0", Control("lblVersion").Text);
            Assert.Equal(38, types.Items.Count);
            Assert.Equal(-1, types.SelectedIndex);

            types.SelectedIndex = types.FindStringExact("Vendors");
            Control("txtFileName").Text = file;
            Assert.True(Control("btnPostDirect").Enabled);

            Private.Call(form, "btnClear_Click", null, EventArgs.Empty);
            Assert.Equal(-1, types.SelectedIndex);
            Assert.Equal("", Control("txtFileName").Text);
            Assert.Equal("", Control("txtSettingName").Text);
            Assert.False(Control("btnPostDirect").Enabled);
        }

        [Fact]
        public void OpeningAFilePicksTheTypeFromItsFolder()
        {
            string folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"), "Sales Orders");
            Directory.CreateDirectory(folder);
            string path = Path.Combine(folder, "orders.xml");
            File.WriteAllText(path, "<documents />");

            // The dialog is answered from inside its own message loop, as a user would: the file
            // name typed, then Open.
            OpenFileDialog dialog = (OpenFileDialog)Private.GetField(form, "openFileDialog");
            Timer timer = new Timer { Interval = 300 };
            timer.Tick += (sender, e) =>
            {
                timer.Stop();
                ((Control)Private.GetField(dialog, "fileNameComboBox")).Text = path;
                ((Button)Private.GetField(dialog, "openSaveButton")).PerformClick();
            };
            timer.Start();
            Private.Call(form, "btnOpenFile_Click", null, EventArgs.Empty);
            Directory.Delete(Path.GetDirectoryName(folder), true);

            Assert.Equal(path, Control("txtFileName").Text);
            Assert.Equal("Sales Orders", Control("cboDocumentTypes").Text);
        }

        [Fact]
        public void PostDirectAndOverHttpShowTheLibrarysAnswer()
        {
            File.WriteAllText(file, "<documents />");
            ComboBox types = (ComboBox)Control("cboDocumentTypes");
            types.SelectedIndex = types.FindStringExact("Sales Invoices");
            Control("txtFileName").Text = file;

            string url = string.Format("http://localhost:{0}/Obberen.Services/Processing.svc", ServiceTests.FreePort());
            Process host = ServiceTests.StartHost(url);
            try
            {
                Control("txtURLDetail").Text = url.Substring("http://".Length, url.Length - "http://".Length - "/Processing.svc".Length);
                Assert.Contains("not licensed", Post("btnPostHTTP"));
                Assert.Equal("N/A", Control("lblSuccessCount").Text);
            }
            finally
            {
                host.Kill();
            }

            // Last: under Mono, a web service call made in a test's application domain hides its
            // app.config from later clients, and the window makes a client on every click.
            Assert.Contains("not licensed", Post("btnPostDirect"));
        }

        [Fact]
        public void CustomerListLoadsFromTheSettingsDatabase()
        {
            company.Execute("INSERT INTO tblCustomers (strCustName) VALUES (@p0)", "Alpha Stores");
            company.Execute("INSERT INTO tblCustomers (strCustName) VALUES (@p0)", "Beta Traders");

            Private.Call(form, "LoadCustomers");

            ComboBox customers = (ComboBox)Control("cboCustomer");
            Assert.Equal(new object[] { "Alpha Stores", "Beta Traders" }, new[] { customers.Items[0], customers.Items[1] });
        }

        public void Dispose()
        {
            form.Dispose();
            File.Delete(file);
            company.Dispose();
        }
    }
}
