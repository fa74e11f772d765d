/*
 * Drives a test form that sends an XML file or an enquiry request to the integration layer and
 * shows the reply. The request goes either to the Documents, Maintenance and Enquiries classes
 * called in process, or to the ObberenService.ProcessingClient service proxy. Choosing a document
 * type reconfigures the option checkboxes, date pickers and customer list. Every change to the
 * file, setting, URL or options then funnels into GoodToGo, which decides whether the two post
 * buttons are enabled. Both buttons share btnPost_Click, which tells them apart by their Tag,
 * dispatches on the document type text, and parses the reply into a success count and the results
 * box. The type strings are keys shared by the combo list, both switches, the post dispatch and
 * the folder lookup in btnOpenFile_Click, so they must match exactly.
 */
using System;
using System.ComponentModel;
using System.Data.SqlClient;
using System.IO;
using System.Net.Security;
using System.Xml;
using System.ServiceModel;
using System.ServiceModel.Security;
using System.Windows.Forms;

namespace ObberenTest
{
    public partial class frmMain : Form
    {
        /// <summary>
        /// Builds the controls from the designer code only; all runtime defaults and the document
        /// type list are applied later, in frmMain_Load.
        /// </summary>
        public frmMain()
        {
            InitializeComponent();
        }

        private void frmMain_Load(object sender, EventArgs e)
        {
            // The default enquiry window runs from two months before today up to today, and both
            // ends carry a midnight time part because DateTime.Today has no time of day.
            dtpRangeFrom.Value = DateTime.Today.AddMonths(-2);
            dtpRangeTo.Value = DateTime.Today;
            // The range pickers and the customer picker start hidden;
            // cboDocumentTypes_SelectedIndexChanged shows them only for the enquiry types that
            // read them in btnPost_Click.
            lblRangeFrom.Visible = false;
            lblRangeTo.Visible = false;
            dtpRangeFrom.Visible = false;
            dtpRangeTo.Visible = false;
            lblCustomer.Visible = false;
            cboCustomer.Visible = false;
            // Keeps chkAll off until a document type enables it. The designer already leaves it
            // unchecked, so this assignment changes nothing and raises no CheckedChanged.
            chkAll.Checked = false;
            chkAll.Enabled = false;
            cmbList.SelectedIndex = 0;

            lblVersion.Text = string.Format("Version: V{0}", Application.ProductVersion.Substring(0, Application.ProductVersion.LastIndexOf(".")));

            #region Document Types

            // Each label added below is a key. It is compared with == in
            // cboDocumentTypes_SelectedIndexChanged and btnPost_Click, and matched against folder
            // names when a file is opened. Renaming one here without changing those places leaves
            // the type with no matching branch.
            cboDocumentTypes.Items.Clear();
            cboDocumentTypes.Items.Add("Departments");
            cboDocumentTypes.Items.Add("Journal Entries");
            cboDocumentTypes.Items.Add("Receipt & Payment Journals");
            cboDocumentTypes.Items.Add("General Ledger Balance Enquiries");
            cboDocumentTypes.Items.Add("General Ledger Account Enquiries");
            cboDocumentTypes.Items.Add("Sales Tax Enquiries");
            cboDocumentTypes.Items.Add("Vendors");
            cboDocumentTypes.Items.Add("Vendor Enquiries");
            cboDocumentTypes.Items.Add("Purchase Quotes");
            cboDocumentTypes.Items.Add("Purchase Orders");
            cboDocumentTypes.Items.Add("Purchase Order Enquiries");
            cboDocumentTypes.Items.Add("Goods Received");
            cboDocumentTypes.Items.Add("Purchase Invoices");
            cboDocumentTypes.Items.Add("Purchase Invoice Enquiries");
            cboDocumentTypes.Items.Add("Debit Notes");
            cboDocumentTypes.Items.Add("Payments");
            cboDocumentTypes.Items.Add("Customers");
            cboDocumentTypes.Items.Add("Customer Enquiries");
            cboDocumentTypes.Items.Add("Customer Category Enquiries");
            cboDocumentTypes.Items.Add("Sales Persons");
            cboDocumentTypes.Items.Add("Sales Freehand Quotes");
            cboDocumentTypes.Items.Add("Sales Quotes");
            cboDocumentTypes.Items.Add("Sales Orders");
            cboDocumentTypes.Items.Add("Sales Order Enquiries");
            cboDocumentTypes.Items.Add("Sales Invoices");
            cboDocumentTypes.Items.Add("Sales Invoice Enquiries");
            cboDocumentTypes.Items.Add("Credit Notes");
            cboDocumentTypes.Items.Add("Receipts");
            cboDocumentTypes.Items.Add("Inventory Items");
            cboDocumentTypes.Items.Add("Inventory Category Enquiries");
            cboDocumentTypes.Items.Add("Inventory Location Enquiries");
            cboDocumentTypes.Items.Add("Inventory Enquiries");
            cboDocumentTypes.Items.Add("Inventory Enquiries by Categories");
            cboDocumentTypes.Items.Add("Inventory Adjustments");
            cboDocumentTypes.Items.Add("Inventory Adjustments Enquiries");
            cboDocumentTypes.Items.Add("Inventory Transfers");
            cboDocumentTypes.Items.Add("Stock Pick");
            cboDocumentTypes.Items.Add("Tender Type Enquiries");

            #endregion

            // Leaves no type selected. The post buttons start disabled in the designer, and
            // GoodToGo enables them only once a type index of 0 or more is selected.
            cboDocumentTypes.SelectedIndex = -1;
        }

        /// <summary>
        /// Opens an XML file and picks the document type from the name of the folder that holds it.
        /// </summary>
        private void btnOpenFile_Click(object sender, EventArgs e)
        {
            if (openFileDialog.ShowDialog() == DialogResult.OK)
            {
                // Removing the bare file name from the full path leaves the folder path, and
                // DirectoryInfo.Name gives its last segment. For a file at ...\Sales
                // Orders\order1.xml, folder.Name is "Sales Orders", which selects that entry.
                DirectoryInfo folder = new DirectoryInfo(openFileDialog.FileName.Replace(openFileDialog.SafeFileName, ""));
                // Assigning the text raises txtFileName_TextChanged, so GoodToGo already runs
                // here, before the type has been chosen from the folder.
                txtFileName.Text = openFileDialog.FileName;
                // FindStringExact returns -1 when no entry equals the folder name, which clears
                // any earlier selection. A change of index raises
                // cboDocumentTypes_SelectedIndexChanged, which resets the options and empties the
                // results box.
                cboDocumentTypes.SelectedIndex = cboDocumentTypes.FindStringExact(folder.Name);
            }

            // Also runs when the dialog is cancelled, so the buttons match whatever state the form
            // is in afterwards.
            GoodToGo();
        }

        /// <summary>
        /// Resets the inputs. Deselecting the type routes through
        /// cboDocumentTypes_SelectedIndexChanged, whose default branch handles the empty text.
        /// Clearing non-empty text raises the TextChanged handlers, so GoodToGo re-runs after each
        /// step.
        /// </summary>
        private void btnClear_Click(object sender, EventArgs e)
        {
            txtFileName.Clear();
            cboDocumentTypes.SelectedIndex = -1;
            txtSettingName.Clear();
        }

        private void txtFileName_TextChanged(object sender, EventArgs e)
        {
            GoodToGo();
        }

        private void txtSettingName_TextChanged(object sender, EventArgs e)
        {
            GoodToGo();
        }

        /// <summary>
        /// Shows the modal picker. Its SelectedSettingName becomes the setting name passed to every
        /// integration call. txtSettingName is read-only in the designer, so the user fills it only
        /// through this dialog.
        /// </summary>
        private void btnSettings_Click(object sender, EventArgs e)
        {
            var settingDialog = new NorreLio.Integration.Configuration.frmSettingPicker();
            if (settingDialog.ShowDialog(this) == DialogResult.OK)
            {
                txtSettingName.Text = settingDialog.SelectedSettingName;
            }
            else
            {
                // Cancelling wipes any earlier choice rather than keeping it. The TextChanged
                // handler then makes GoodToGo re-evaluate with no setting.
                txtSettingName.Clear();
            }

            // Customers are read from the database of the chosen setting, so they are loaded only
            // here, right after a setting is picked. Selecting Sales Invoice Enquiries afterwards
            // does not fill the list, so the type has to be chosen before the setting.
            if (cboDocumentTypes.Text == "Sales Invoice Enquiries")
            {
                LoadCustomers();
            }
        }

        /// <summary>
        /// Reconfigures the option controls for the chosen type. chkAll and chkDefaultOnly each set
        /// the other to the opposite value in their CheckedChanged handlers. Because of that, every
        /// Checked assignment here can flip the other box and re-enter GoodToGo, and the final
        /// values follow that chain, not just the order of the lines.
        /// </summary>
        private void cboDocumentTypes_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Baseline first: the checkbox texts, visibility and ticks, plus the date range, go
            // back to their idle state before the switch turns on only what the chosen type uses.
            chkAll.Text = "Get All ...";
            chkAll.Visible = true;
            chkAll.Checked = false;
            chkAll.Enabled = false;
            chkDefaultOnly.Checked = false;
            chkDefaultOnly.Visible = false;
            chkWebstoreOnly.Text = "Get Webstore ...";
            chkWebstoreOnly.Checked = false;
            chkWebstoreOnly.Visible = false;
            lblRangeFrom.Visible = false;
            lblRangeTo.Visible = false;
            dtpRangeFrom.Visible = false;
            dtpRangeTo.Visible = false;
            // Clears the count and the results here so a reply from one type is never left on
            // screen under another.
            lblSuccessCount.Text = "N/A";
            rtxtResults.Clear();

            // Text is empty when the index is -1, which lands in default. The six listed types
            // without their own case also take default: the two General Ledger enquiries, Sales
            // Tax Enquiries, Goods Received, Inventory Transfers and Stock Pick.
            switch (cboDocumentTypes.Text)
            {
                // Posting types that always read a file. chkAll stays off and disabled, so
                // GoodToGo requires a file name before posting.
                case "Journal Entries":
                case "Receipt & Payment Journals":
                case "Departments":
                case "Vendors":
                    chkAll.Checked = false;
                    chkAll.Enabled = false;
                    lblCustomer.Visible = false;
                    cboCustomer.Visible = false;
                    break;

                // Shows the date range. A visible dtpRangeFrom satisfies the file test in
                // GoodToGo. For Purchase Order Enquiries, btnPost_Click then queries by date when
                // no file is chosen.
                case "Purchase Quotes":
                case "Purchase Orders":
                case "Purchase Order Enquiries":
                    chkAll.Checked = false;
                    chkAll.Visible = false;
                    lblRangeFrom.Visible = true;
                    lblRangeTo.Visible = true;
                    dtpRangeFrom.Visible = true;
                    dtpRangeTo.Visible = true;
                    lblCustomer.Visible = false;
                    cboCustomer.Visible = false;
                    break;

                // Same layout as the group above. For Purchase Invoice Enquiries, btnPost_Click
                // queries by date only and never reads the file.
                case "Purchase Invoices":
                case "Purchase Invoice Enquiries":
                    chkAll.Checked = false;
                    chkAll.Visible = false;
                    lblRangeFrom.Visible = true;
                    lblRangeTo.Visible = true;
                    dtpRangeFrom.Visible = true;
                    dtpRangeTo.Visible = true;
                    lblCustomer.Visible = false;
                    cboCustomer.Visible = false;
                    break;

                // Same file-driven setup as the journal group: no all option, and the file, type
                // and setting must all be present.
                case "Debit Notes":
                case "Payments":
                case "Customers":
                case "Sales Persons":
                case "Sales Freehand Quotes":
                case "Sales Quotes":
                case "Sales Orders":
                case "Sales Invoices":
                case "Credit Notes":
                case "Receipts":
                case "Inventory Items":
                    chkAll.Checked = false;
                    chkAll.Enabled = false;
                    lblCustomer.Visible = false;
                    cboCustomer.Visible = false;
                    break;

                // Shows the webstore box without an all option. btnPost_Click reads it to choose
                // between the inventory and the webstore category search, both fed from the file.
                case "Inventory Enquiries by Categories":
                    chkAll.Checked = false;
                    chkAll.Enabled = false;
                    chkWebstoreOnly.Text = "Get Webstore Items By Categories";
                    chkWebstoreOnly.Visible = true;
                    lblCustomer.Visible = false;
                    cboCustomer.Visible = false;
                    break;

                // chkAll is enabled with a vendor label. Checking it lets btnPost_Click fetch
                // every vendor with no file, and GoodToGo then drops the file requirement.
                case "Vendor Enquiries":
                    chkAll.Checked = false;
                    chkAll.Enabled = true;
                    chkAll.Text = "Get all Vendors";
                    lblCustomer.Visible = false;
                    cboCustomer.Visible = false;
                    break;

                case "Customer Enquiries":
                case "Inventory Enquiries":
                    // Only the two labels above reach this expression, so it yields "Get All
                    // Customers" for Customer Enquiries and "Get All Inventory Items" for
                    // Inventory Enquiries.
                    chkAll.Text = cboDocumentTypes.Text.Contains("Vendor")
                                    ? "Get All Vendors"
                                    : cboDocumentTypes.Text.Contains("Customer")
                                        ? "Get All Customers"
                                        : "Get All Inventory Items";
                    chkAll.Checked = false;
                    chkAll.Enabled = true;
                    lblCustomer.Visible = false;
                    cboCustomer.Visible = false;
                    // Webstore items are offered only for inventory. chkAll_CheckedChanged enables
                    // this box only while chkAll is checked, and btnPost_Click consults it only in
                    // its all-items branch.
                    if (cboDocumentTypes.Text == "Inventory Enquiries")
                    {
                        chkWebstoreOnly.Text = "Get Webstore Items";
                        chkWebstoreOnly.Visible = true;
                    }
                    break;

                // Date range plus an optional file: btnPost_Click queries by date when txtFileName
                // is empty and by the file contents otherwise.
                case "Sales Order Enquiries":
                    chkAll.Checked = false;
                    chkAll.Visible = false;
                    lblRangeFrom.Visible = true;
                    lblRangeTo.Visible = true;
                    dtpRangeFrom.Visible = true;
                    dtpRangeTo.Visible = true;
                    lblCustomer.Visible = false;
                    cboCustomer.Visible = false;
                    break;

                // Like Sales Order Enquiries, but the customer list is also shown. The chosen
                // customer's name is passed with the date range, and LoadCustomers fills the list
                // when a setting is picked.
                case "Sales Invoice Enquiries":
                    chkAll.Checked = false;
                    chkAll.Visible = false;
                    lblRangeFrom.Visible = true;
                    lblRangeTo.Visible = true;
                    dtpRangeFrom.Visible = true;
                    dtpRangeTo.Visible = true;
                    lblCustomer.Visible = true;
                    cboCustomer.Visible = true;
                    break;

                // chkAll is forced on and locked, so GoodToGo needs only the type and the setting.
                // The webstore box switches the request to the webstore category list.
                case "Inventory Category Enquiries":
                    chkAll.Text = "Get All Inventory Categories";
                    chkAll.Visible = true;
                    chkAll.Checked = true;
                    chkAll.Enabled = false;
                    chkWebstoreOnly.Text = "Get Webstore Categories";
                    chkWebstoreOnly.Visible = true;
                    lblCustomer.Visible = false;
                    cboCustomer.Visible = false;
                    break;

                // Locked on like the category enquiry, because the tender type call in
                // btnPost_Click takes only the setting name.
                case "Tender Type Enquiries":
                    chkAll.Text = "Get All Tender Types";
                    chkAll.Visible = true;
                    chkAll.Checked = true;
                    chkAll.Enabled = false;
                    lblCustomer.Visible = false;
                    cboCustomer.Visible = false;
                    break;

                // chkAll and chkDefaultOnly are both usable here, and checking one unchecks the
                // other through their handlers. btnPost_Click reads only chkDefaultOnly to choose
                // between all locations and the default one.
                case "Inventory Location Enquiries":
                    chkAll.Text = "Get All Inventory Locations";
                    chkAll.Visible = true;
                    chkAll.Enabled = true;
                    chkDefaultOnly.Visible = true;
                    lblCustomer.Visible = false;
                    cboCustomer.Visible = false;
                    break;

                // Checking chkAll fetches every adjustment with no file. Left unchecked, the file
                // contents act as the filter.
                case "Inventory Adjustments Enquiries":
                    chkAll.Text = "Get All Inventory Adjustments";
                    chkAll.Visible = true;
                    chkAll.Enabled = true;
                    lblCustomer.Visible = false;
                    cboCustomer.Visible = false;
                    break;

                // A posting type with no all option: the checkbox is hidden and disabled, so a
                // file is required.
                case "Inventory Adjustments":
                    chkAll.Visible = false;
                    chkAll.Enabled = false;
                    lblCustomer.Visible = false;
                    cboCustomer.Visible = false;
                    break;

                // Always a full list. The call in btnPost_Click takes only the setting name, so
                // chkAll is forced on to free GoodToGo from needing a file.
                case "Customer Category Enquiries":
                    chkAll.Text = "Get All Customer Categories";
                    chkAll.Visible = true;
                    chkAll.Checked = true;
                    chkAll.Enabled = false;
                    lblCustomer.Visible = false;
                    cboCustomer.Visible = false;
                    break;

                // Reached by the six types without their own case and by an empty selection.
                // chkAll is left unchecked but enabled.
                default:
                    chkAll.Checked = false;
                    chkAll.Enabled = true;
                    lblCustomer.Visible = false;
                    cboCustomer.Visible = false;
                    break;
            }

            // Runs last so the post buttons reflect the final visibility of the date range and the
            // final checkbox states.
            GoodToGo();
        }

        /// <summary>
        /// Checking chkAll unchecks chkDefaultOnly, and unchecking it ticks chkDefaultOnly. That
        /// raises chkDefaultOnly_CheckedChanged, which writes back the value chkAll already holds,
        /// so the pair settles after one round.
        /// </summary>
        private void chkAll_CheckedChanged(object sender, EventArgs e)
        {
            chkDefaultOnly.Checked = !chkAll.Checked;
            // The webstore filter is usable only while all records are requested, matching the
            // branches in btnPost_Click that read it.
            chkWebstoreOnly.Enabled = chkAll.Checked;
            GoodToGo();
        }

        /// <summary>
        /// Mirror of chkAll_CheckedChanged. The nested write stops recursing because the other box
        /// already holds the opposite value when its handler writes back.
        /// </summary>
        private void chkDefaultOnly_CheckedChanged(object sender, EventArgs e)
        {
            chkAll.Checked = !chkDefaultOnly.Checked;
            GoodToGo();
        }

        private void txtURLDetail_TextChanged(object sender, EventArgs e)
        {
            GoodToGo();
        }

        /// <summary>
        /// Sets the enabled state of both post buttons from the current inputs. Nearly every
        /// handler calls it, so the buttons track each change to the file, type, setting, URL or
        /// options.
        /// </summary>
        private void GoodToGo()
        {
            // Without chkAll, a request needs a file, or a visible date range instead, together
            // with a type and a setting; the HTTP button also needs URL text. A checked
            // chkDefaultOnly enables both buttons regardless. For example, Purchase Invoice
            // Enquiries with a setting and no file enables both, because dtpRangeFrom is visible
            // and the default URL text is non-empty.
            if (!chkAll.Checked)
            {
                btnPostDirect.Enabled = ((txtFileName.Text.Length > 0 || dtpRangeFrom.Visible)
                                        && cboDocumentTypes.SelectedIndex >= 0
                                        && txtSettingName.Text.Length > 0) || chkDefaultOnly.Checked;

                btnPostHTTP.Enabled = ((txtFileName.Text.Length > 0 || dtpRangeFrom.Visible)
                                        && txtURLDetail.Text.Length > 0
                                        && cboDocumentTypes.SelectedIndex >= 0
                                        && txtSettingName.Text.Length > 0) || chkDefaultOnly.Checked;
            }
            else
            {
                // With chkAll checked no file is needed, because the all-records calls take only
                // the setting name.
                btnPostDirect.Enabled = (cboDocumentTypes.SelectedIndex >= 0 && txtSettingName.Text.Length > 0);
                btnPostHTTP.Enabled = (txtURLDetail.Text.Length > 0
                                        && cboDocumentTypes.SelectedIndex >= 0
                                        && txtSettingName.Text.Length > 0);
            }
        }

        /// <summary>
        /// Sends the request for the selected type through the path named by the clicked button,
        /// then formats the reply into the success count and the results box.
        /// </summary>
        private void btnPost_Click(object sender, EventArgs e)
        {
            try
            {
                // The designer sets Tag to "DIRECT" or "HTTP". Any other tag matches neither
                // branch, leaves xmlResult empty, and the method returns before parsing.
                string tagPosting = ((Button)sender).Tag.ToString();
                // Stays empty unless a branch assigns it, so the length check further down ends
                // the method without output.
                string xmlResult = string.Empty;
                // Captured once and compared against every dispatch block below. Each label in the
                // type list has exactly one block.
                string documentType = cboDocumentTypes.Text;
                string settingName = txtSettingName.Text;

                // Clears the previous outcome before calling, so a failed or empty reply leaves
                // the box blank and the count at N/A.
                lblSuccessCount.Text = "N/A";
                rtxtResults.Clear();
                ObberenService.ProcessingClient httpObject = new ObberenService.ProcessingClient();
                // A malformed address makes the EndpointAddress constructor throw. The catch block
                // shows that message even when the direct button was used.
                httpObject.Endpoint.Address = new EndpointAddress(string.Format("{0}{1}{2}", Convert.ToString(cmbList.SelectedItem),txtURLDetail.Text, txtService.Text));

                #region Job Costing Documents

                // The type strings are distinct, so only one of the if blocks below runs. DIRECT
                // blocks call the integration classes in process; HTTP blocks call the matching
                // service operation and then close the proxy. File.ReadAllText reads the whole
                // file each time, so an empty or missing file name throws and ends in the catch
                // block.
                if (documentType == "Journal Entries")
                {
                    if (tagPosting == "DIRECT")
                        xmlResult = new NorreLio.Integration.Documents().ProcessJournalEntries(settingName, File.ReadAllText(txtFileName.Text));
                    else if (tagPosting == "HTTP")
                    {
                        xmlResult = httpObject.ProcessJournalEntries(settingName, File.ReadAllText(txtFileName.Text));
                        httpObject.Close();
                    }
                }
                if (documentType == "Receipt & Payment Journals")
                {
                    if (tagPosting == "DIRECT")
                        xmlResult = new NorreLio.Integration.Documents().ProcessReceiptAndPaymentJournals(settingName, File.ReadAllText(txtFileName.Text));
                    else if (tagPosting == "HTTP")
                    {
                        xmlResult = httpObject.ProcessReceiptAndPaymentJournals(settingName, File.ReadAllText(txtFileName.Text));
                        httpObject.Close();
                    }
                }
                if (documentType == "Departments")
                {
                    if (tagPosting == "DIRECT")
                        xmlResult = new NorreLio.Integration.Documents().ProcessDepartments(settingName, File.ReadAllText(txtFileName.Text));
                    else if (tagPosting == "HTTP")
                    {
                        xmlResult = httpObject.ProcessDepartments(settingName, File.ReadAllText(txtFileName.Text));
                        httpObject.Close();
                    }
                }
                if (documentType == "General Ledger Balance Enquiries")
                {
                    if (tagPosting == "DIRECT")
                        xmlResult = new NorreLio.Integration.Documents().ProcessGeneralLedgerBalance(settingName, File.ReadAllText(txtFileName.Text));
                    else if (tagPosting == "HTTP")
                    {
                        xmlResult = httpObject.ProcessGeneralLedgerBalance(settingName, File.ReadAllText(txtFileName.Text));
                        httpObject.Close();
                    }
                }
                if (documentType == "General Ledger Account Enquiries")
                {
                    if (tagPosting == "DIRECT")
                        xmlResult = new NorreLio.Integration.Documents().ProcessGeneralLedgerAccount(settingName, File.ReadAllText(txtFileName.Text));
                    else if (tagPosting == "HTTP")
                    {
                        xmlResult = httpObject.ProcessGeneralLedgerAccount(settingName, File.ReadAllText(txtFileName.Text));
                        httpObject.Close();
                    }
                }
                if (documentType == "Sales Tax Enquiries")
                {
                    if (tagPosting == "DIRECT")
                        xmlResult = new NorreLio.Integration.Documents().ProcessSalesTax(settingName, File.ReadAllText(txtFileName.Text));
                    else if (tagPosting == "HTTP")
                    {
                        xmlResult = httpObject.ProcessSalesTax(settingName, File.ReadAllText(txtFileName.Text));
                        httpObject.Close();
                    }
                }
                // Vendors, Customers, Sales Persons and Inventory Items post through Maintenance
                // rather than Documents.
                if (documentType == "Vendors")
                {
                    if (tagPosting == "DIRECT")
                        xmlResult = new NorreLio.Integration.Maintenance().ProcessVendors(settingName, File.ReadAllText(txtFileName.Text));
                    else if (tagPosting == "HTTP")
                    {
                        xmlResult = httpObject.ProcessVendors(settingName, File.ReadAllText(txtFileName.Text));
                        httpObject.Close();
                    }
                }
                // With chkAll checked no file is read. The in-process class overloads GetVendors
                // for that case, while the service exposes a separate GetVendorsAll operation.
                if (documentType == "Vendor Enquiries")
                {
                    if (tagPosting == "DIRECT")
                    {
                        NorreLio.Integration.Enquiries dispatcher = new NorreLio.Integration.Enquiries();
                        if (chkAll.Checked) xmlResult = dispatcher.GetVendors(settingName);
                        else xmlResult = dispatcher.GetVendors(settingName, File.ReadAllText(txtFileName.Text));
                    }
                    else if (tagPosting == "HTTP")
                    {
                        if (chkAll.Checked) xmlResult = httpObject.GetVendorsAll(settingName);
                        else xmlResult = httpObject.GetVendors(settingName, File.ReadAllText(txtFileName.Text));
                        httpObject.Close();
                    }
                }

                #endregion

                #region Purchase Documents

                if (documentType == "Purchase Quotes")
                {
                    if (tagPosting == "DIRECT")
                        xmlResult = new NorreLio.Integration.Documents().ProcessPurchaseQuotes(settingName, File.ReadAllText(txtFileName.Text));
                    else if (tagPosting == "HTTP")
                    {
                        xmlResult = httpObject.ProcessPurchaseQuotes(settingName, File.ReadAllText(txtFileName.Text));
                        httpObject.Close();
                    }
                }
                if (documentType == "Purchase Orders")
                {
                    if (tagPosting == "DIRECT")
                        xmlResult = new NorreLio.Integration.Documents().ProcessPurchaseOrders(settingName, File.ReadAllText(txtFileName.Text));
                    else if (tagPosting == "HTTP")
                    {
                        xmlResult = httpObject.ProcessPurchaseOrders(settingName, File.ReadAllText(txtFileName.Text));
                        httpObject.Close();
                    }
                }
                // An empty file name means a date-range query; otherwise the file contents are the
                // filter, which the service exposes as GetPurchaseOrdersBy.
                if (documentType == "Purchase Order Enquiries")
                {
                    if (tagPosting == "DIRECT")
                    {
                        NorreLio.Integration.Enquiries dispatcher = new NorreLio.Integration.Enquiries();
                        if (txtFileName.Text.Length == 0)
                            xmlResult = dispatcher.GetPurchaseOrders(settingName, dtpRangeFrom.Value, dtpRangeTo.Value);
                        else
                            xmlResult = dispatcher.GetPurchaseOrders(settingName, File.ReadAllText(txtFileName.Text));
                    }
                    else if (tagPosting == "HTTP")
                    {
                        if (txtFileName.Text.Length == 0)
                            xmlResult = httpObject.GetPurchaseOrders(settingName, dtpRangeFrom.Value, dtpRangeTo.Value);
                        else
                            xmlResult = httpObject.GetPurchaseOrdersBy(settingName, File.ReadAllText(txtFileName.Text));
                        httpObject.Close();
                    }
                }
                if (documentType == "Purchase Invoices")
                {
                    if (tagPosting == "DIRECT")
                        xmlResult = new NorreLio.Integration.Documents().ProcessPurchaseInvoices(settingName, File.ReadAllText(txtFileName.Text));
                    else if (tagPosting == "HTTP")
                    {
                        xmlResult = httpObject.ProcessPurchaseInvoices(settingName, File.ReadAllText(txtFileName.Text));
                        httpObject.Close();
                    }
                }
                // Always a date-range query from the two pickers; any chosen file is ignored.
                if (documentType == "Purchase Invoice Enquiries")
                {
                    if (tagPosting == "DIRECT")
                    {
                        NorreLio.Integration.Enquiries dispatcher = new NorreLio.Integration.Enquiries();
                        xmlResult = dispatcher.GetPurchaseInvoices(settingName, dtpRangeFrom.Value, dtpRangeTo.Value);
                    }
                    else if (tagPosting == "HTTP")
                    {
                        xmlResult = httpObject.GetPurchaseInvoices(settingName, dtpRangeFrom.Value, dtpRangeTo.Value);
                        httpObject.Close();
                    }
                }
                // Goods Received posts through ProcessGRV on both paths, and its reply count comes
                // from the "documents" element.
                if (documentType == "Goods Received")
                {
                    if (tagPosting == "DIRECT")
                        xmlResult = new NorreLio.Integration.Documents().ProcessGRV(settingName, File.ReadAllText(txtFileName.Text));
                    else if (tagPosting == "HTTP")
                    {
                        xmlResult = httpObject.ProcessGRV(settingName, File.ReadAllText(txtFileName.Text));
                        httpObject.Close();
                    }
                }
                if (documentType == "Debit Notes")
                {
                    if (tagPosting == "DIRECT")
                        xmlResult = new NorreLio.Integration.Documents().ProcessDebitNotes(settingName, File.ReadAllText(txtFileName.Text));
                    else if (tagPosting == "HTTP")
                    {
                        xmlResult = httpObject.ProcessDebitNotes(settingName, File.ReadAllText(txtFileName.Text));
                        httpObject.Close();
                    }
                }
                if (documentType == "Payments")
                {
                    if (tagPosting == "DIRECT")
                        xmlResult = new NorreLio.Integration.Documents().ProcessPayments(settingName, File.ReadAllText(txtFileName.Text));
                    else if (tagPosting == "HTTP")
                    {
                        xmlResult = httpObject.ProcessPayments(settingName, File.ReadAllText(txtFileName.Text));
                        httpObject.Close();
                    }
                }

                #endregion

                #region Inventory Documents

                if (documentType == "Stock Pick")
                {
                    if (tagPosting == "DIRECT")
                        xmlResult = new NorreLio.Integration.Documents().ProcessStockPick(settingName, File.ReadAllText(txtFileName.Text));
                    else if (tagPosting == "HTTP")
                    {
                        xmlResult = httpObject.ProcessStockPick(settingName, File.ReadAllText(txtFileName.Text));
                        httpObject.Close();
                    }
                }

                #endregion

                #region Sales Documents

                if (documentType == "Customers")
                {
                    if (tagPosting == "DIRECT")
                        xmlResult = new NorreLio.Integration.Maintenance().ProcessCustomers(settingName, File.ReadAllText(txtFileName.Text));
                    else if (tagPosting == "HTTP")
                    {
                        xmlResult = httpObject.ProcessCustomers(settingName, File.ReadAllText(txtFileName.Text));
                        httpObject.Close();
                    }
                }
                // Same pattern as vendor enquiries: every customer when chkAll is checked,
                // otherwise the file contents filter the result.
                if (documentType == "Customer Enquiries")
                {
                    if (tagPosting == "DIRECT")
                    {
                        NorreLio.Integration.Enquiries dispatcher = new NorreLio.Integration.Enquiries();
                        if (chkAll.Checked) xmlResult = dispatcher.GetCustomers(settingName);
                        else xmlResult = dispatcher.GetCustomers(settingName, File.ReadAllText(txtFileName.Text));
                    }
                    else if (tagPosting == "HTTP")
                    {
                        if (chkAll.Checked) xmlResult = httpObject.GetCustomersAll(settingName);
                        else xmlResult = httpObject.GetCustomers(settingName, File.ReadAllText(txtFileName.Text));
                        httpObject.Close();
                    }
                }
                if (documentType == "Sales Persons")
                {
                    if (tagPosting == "DIRECT")
                        xmlResult = new NorreLio.Integration.Maintenance().ProcessSalesPersons(settingName, File.ReadAllText(txtFileName.Text));
                    else if (tagPosting == "HTTP")
                    {
                        xmlResult = httpObject.ProcessSalesPersons(settingName, File.ReadAllText(txtFileName.Text));
                        httpObject.Close();
                    }
                }
                if (documentType == "Sales Freehand Quotes")
                {
                    if (tagPosting == "DIRECT")
                        xmlResult = new NorreLio.Integration.Documents().ProcessSalesFHQuotes(settingName, File.ReadAllText(txtFileName.Text));
                    else if (tagPosting == "HTTP")
                    {
                        xmlResult = httpObject.ProcessSalesFHQuotes(settingName, File.ReadAllText(txtFileName.Text));
                        httpObject.Close();
                    }
                }
                if (documentType == "Sales Quotes")
                {
                    if (tagPosting == "DIRECT")
                        xmlResult = new NorreLio.Integration.Documents().ProcessSalesQuotes(settingName, File.ReadAllText(txtFileName.Text));
                    else if (tagPosting == "HTTP")
                    {
                        xmlResult = httpObject.ProcessSalesQuotes(settingName, File.ReadAllText(txtFileName.Text));
                        httpObject.Close();
                    }
                }
                if (documentType == "Sales Orders")
                {
                    if (tagPosting == "DIRECT")
                        xmlResult = new NorreLio.Integration.Documents().ProcessSalesOrders(settingName, File.ReadAllText(txtFileName.Text));
                    else if (tagPosting == "HTTP")
                    {
                        xmlResult = httpObject.ProcessSalesOrders(settingName, File.ReadAllText(txtFileName.Text));
                        httpObject.Close();
                    }
                }
                // Date range when no file is chosen, file contents otherwise. The service names
                // the file variant GetSalesOrdersBy.
                if (documentType == "Sales Order Enquiries")
                {
                    if (tagPosting == "DIRECT")
                    {
                        NorreLio.Integration.Enquiries dispatcher = new NorreLio.Integration.Enquiries();
                        if (txtFileName.Text.Length == 0)
                            xmlResult = dispatcher.GetSalesOrders(settingName, dtpRangeFrom.Value, dtpRangeTo.Value);
                        else
                            xmlResult = dispatcher.GetSalesOrders(settingName, File.ReadAllText(txtFileName.Text));
                    }
                    else if (tagPosting == "HTTP")
                    {
                        if (txtFileName.Text.Length == 0)
                            xmlResult = httpObject.GetSalesOrders(settingName, dtpRangeFrom.Value, dtpRangeTo.Value);
                        else
                            xmlResult = httpObject.GetSalesOrdersBy(settingName, File.ReadAllText(txtFileName.Text));

                        httpObject.Close();
                    }
                }
                if (documentType == "Sales Invoices")
                {
                    if (tagPosting == "DIRECT")
                        xmlResult = new NorreLio.Integration.Documents().ProcessSalesInvoices(settingName, File.ReadAllText(txtFileName.Text));
                    else if (tagPosting == "HTTP")
                    {
                        xmlResult = httpObject.ProcessSalesInvoices(settingName, File.ReadAllText(txtFileName.Text));
                        httpObject.Close();
                    }
                }
                // The date query also passes cboCustomer.Text. That is an empty string until a
                // customer is picked, because LoadCustomers leaves nothing selected.
                if (documentType == "Sales Invoice Enquiries")
                {
                    if (tagPosting == "DIRECT")
                    {
                        NorreLio.Integration.Enquiries dispatcher = new NorreLio.Integration.Enquiries();
                        if (txtFileName.Text.Length == 0)
                            xmlResult = dispatcher.GetSalesInvoices(settingName, dtpRangeFrom.Value, dtpRangeTo.Value, cboCustomer.Text);
                        else
                            xmlResult = dispatcher.GetSalesInvoices(settingName, File.ReadAllText(txtFileName.Text));
                    }
                    else if (tagPosting == "HTTP")
                    {
                        if (txtFileName.Text.Length == 0)
                            xmlResult = httpObject.GetSalesInvoices(settingName, dtpRangeFrom.Value, dtpRangeTo.Value, cboCustomer.Text);
                        else
                            xmlResult = httpObject.GetSalesInvoicesBy(settingName, File.ReadAllText(txtFileName.Text));

                        httpObject.Close();
                    }
                }
                if (documentType == "Credit Notes")
                {
                    if (tagPosting == "DIRECT")
                        xmlResult = new NorreLio.Integration.Documents().ProcessCreditNotes(settingName, File.ReadAllText(txtFileName.Text));
                    else if (tagPosting == "HTTP")
                    {
                        xmlResult = httpObject.ProcessCreditNotes(settingName, File.ReadAllText(txtFileName.Text));
                        httpObject.Close();
                    }
                }
                if (documentType == "Receipts")
                {
                    if (tagPosting == "DIRECT")
                        xmlResult = new NorreLio.Integration.Documents().ProcessReceipts(settingName, File.ReadAllText(txtFileName.Text));
                    else if (tagPosting == "HTTP")
                    {
                        xmlResult = httpObject.ProcessReceipts(settingName, File.ReadAllText(txtFileName.Text));
                        httpObject.Close();
                    }
                }
                // Takes only the setting name, matching the locked-on chkAll for this type; no
                // file is read.
                if (documentType == "Customer Category Enquiries")
                {
                    if (tagPosting == "DIRECT")
                        xmlResult = new NorreLio.Integration.Enquiries().GetCustomerCategories(settingName);
                    else if (tagPosting == "HTTP")
                    {
                        xmlResult = httpObject.GetCustomerCategories(settingName);
                        httpObject.Close();
                    }
                }

                #endregion

                #region Inventory Documents

                if (documentType == "Inventory Items")
                {
                    if (tagPosting == "DIRECT")
                        xmlResult = new NorreLio.Integration.Maintenance().ProcessInventoryItems(settingName, File.ReadAllText(txtFileName.Text));
                    else if (tagPosting == "HTTP")
                    {
                        xmlResult = httpObject.ProcessInventoryItems(settingName, File.ReadAllText(txtFileName.Text));
                        httpObject.Close();
                    }
                }
                // The webstore box chooses which category list is fetched, and no file is read on
                // either path.
                if (documentType == "Inventory Category Enquiries")
                {
                    if (tagPosting == "DIRECT")
                    {
                        NorreLio.Integration.Enquiries dispatcher = new NorreLio.Integration.Enquiries();
                        if (!chkWebstoreOnly.Checked)
                            xmlResult = dispatcher.GetInventoryCategories(settingName);
                        else 
                            xmlResult = dispatcher.GetWebstoreCategories(settingName);
                    }
                    else if (tagPosting == "HTTP")
                    {
                        if (!chkWebstoreOnly.Checked)
                            xmlResult = httpObject.GetInventoryCategories(settingName);
                        else 
                            xmlResult = httpObject.GetWebstoreCategories(settingName);

                        httpObject.Close();
                    }
                }
                // The in-process call takes the default-only flag as an argument, while the
                // service offers two operations and this block picks between them.
                if (documentType == "Inventory Location Enquiries")
                {
                    if (tagPosting == "DIRECT")
                    {
                        NorreLio.Integration.Enquiries dispatcher = new NorreLio.Integration.Enquiries();
                        xmlResult = dispatcher.GetInventoryLocations(settingName, chkDefaultOnly.Checked);
                    }
                    else if (tagPosting == "HTTP")
                    {
                        if (chkDefaultOnly.Checked) xmlResult = httpObject.GetInventoryLocationDefault(settingName);
                        else xmlResult = httpObject.GetInventoryLocations(settingName);
                        httpObject.Close();
                    }
                }
                // All items, or all webstore items, when chkAll is checked. Otherwise the file
                // filters the items and the webstore box is ignored.
                if (documentType == "Inventory Enquiries")
                {
                    if (tagPosting == "DIRECT")
                    {
                        NorreLio.Integration.Enquiries dispatcher = new NorreLio.Integration.Enquiries();
                        if (chkAll.Checked) { if (!chkWebstoreOnly.Checked) xmlResult = dispatcher.GetInventoryItems(settingName); else xmlResult = dispatcher.GetWebstoreItems(settingName); }
                        else xmlResult = dispatcher.GetInventoryItems(settingName, File.ReadAllText(txtFileName.Text));
                    }
                    else if (tagPosting == "HTTP")
                    {
                        if (chkAll.Checked) { if (!chkWebstoreOnly.Checked) xmlResult = httpObject.GetInventoryItemsAll(settingName); else xmlResult = httpObject.GetWebstoreItems(settingName); }
                        else xmlResult = httpObject.GetInventoryItems(settingName, File.ReadAllText(txtFileName.Text));
                        httpObject.Close();
                    }
                }
                // Both searches take their categories from the file; the webstore box decides
                // which of the two is called.
                if (documentType == "Inventory Enquiries by Categories")
                {
                    if (tagPosting == "DIRECT")
                    {
                        NorreLio.Integration.Enquiries dispatcher = new NorreLio.Integration.Enquiries();
                        if (!chkWebstoreOnly.Checked) xmlResult = dispatcher.GetInventoryItemsByCategories(settingName, File.ReadAllText(txtFileName.Text));
                        else xmlResult = dispatcher.GetWebstoreItemsByCategories(settingName, File.ReadAllText(txtFileName.Text));
                    }
                    else if (tagPosting == "HTTP")
                    {
                        if (!chkWebstoreOnly.Checked) xmlResult = httpObject.GetInventoryItemsByCategories(settingName, File.ReadAllText(txtFileName.Text));
                        else xmlResult = httpObject.GetWebstoreItemsByCategories(settingName, File.ReadAllText(txtFileName.Text));
                        httpObject.Close();
                    }
                }
                // Every adjustment when chkAll is checked, otherwise the file contents filter
                // them.
                if (documentType == "Inventory Adjustments Enquiries")
                {
                    if (tagPosting == "DIRECT")
                    {
                        NorreLio.Integration.Enquiries dispatcher = new NorreLio.Integration.Enquiries();
                        if (chkAll.Checked) xmlResult = dispatcher.GetInventoryAdjustments(settingName);
                        else xmlResult = dispatcher.GetInventoryAdjustments(settingName, File.ReadAllText(txtFileName.Text));
                    }
                    else if (tagPosting == "HTTP")
                    {
                        if (chkAll.Checked) xmlResult = httpObject.GetInventoryAdjustmentsAll(settingName);
                        else xmlResult = httpObject.GetInventoryAdjustments(settingName, File.ReadAllText(txtFileName.Text));
                        httpObject.Close();
                    }
                }
                if (documentType == "Inventory Adjustments")
                {
                    if (tagPosting == "DIRECT")
                        xmlResult = new NorreLio.Integration.Documents().ProcessInventoryAdjustments(settingName, File.ReadAllText(txtFileName.Text));
                    else if (tagPosting == "HTTP")
                    {
                        xmlResult = httpObject.ProcessInventoryAdjustments(settingName, File.ReadAllText(txtFileName.Text));
                        httpObject.Close();
                    }
                }
                if (documentType == "Inventory Transfers")
                {
                    if (tagPosting == "DIRECT")
                        xmlResult = new NorreLio.Integration.Documents().ProcessInventoryTransfers(settingName, File.ReadAllText(txtFileName.Text));
                    else if (tagPosting == "HTTP")
                    {
                        xmlResult = httpObject.ProcessInventoryTransfers(settingName, File.ReadAllText(txtFileName.Text));
                    }
                }

                #endregion

                #region POS Enquiries

                // Tender types need only the setting name, which is why chkAll is locked on for
                // this type.
                if (documentType == "Tender Type Enquiries")
                {
                    if (tagPosting == "DIRECT")
                    {
                        NorreLio.Integration.Enquiries dispatcher = new NorreLio.Integration.Enquiries();
                        xmlResult = dispatcher.GetTenderTypes(settingName);
                    }
                    else if (tagPosting == "HTTP")
                    {
                        xmlResult = httpObject.GetTenderTypes(settingName);
                        httpObject.Close();
                    }
                }

                #endregion

                #region Format xmlResult output

                // Nothing to show. The count and the box were already reset before the call, so
                // the user sees N/A and an empty box.
                if (xmlResult.Length == 0) return;

                // Entity unescaping applies only to non-enquiry types, so enquiry replies keep
                // "&amp;" in the text shown to the user.
                if (xmlResult.Contains("&amp;") && !documentType.Contains("Enquiries")) xmlResult = xmlResult.Replace("&amp;", "&");

                XmlDocument xml = new XmlDocument();
                // Without a resolver, external resources referenced by the reply are not fetched
                // while it is parsed.
                xml.XmlResolver = null;
                // The parsed copy has every backtick, apostrophe and ampersand removed so that
                // stray characters in the reply do not make LoadXml throw. Only the count is read
                // from this copy; the results box shows xmlResult. For example, "A &amp; B" in a
                // posting reply becomes "A & B" at the step above and "A  B" here, while an
                // enquiry's "&amp;" becomes "amp;".
                xml.LoadXml(xmlResult.Replace("`","").Replace("'","").Replace("&",""));

                // Both stay null until a branch below looks up a summary element.
                XmlNodeList xmlTotals = null;
                XmlNode xmlTotal = null;

                // These tests search the raw reply text, case-sensitively. The reply must also
                // hold an element of that name, because the InnerText of its first match is what
                // gets shown.
                if (xmlResult.Contains("incompatible"))
                {
                    xmlTotals = xml.GetElementsByTagName("incompatible");
                    if (xmlTotals == null) return;
                    xmlTotal = xmlTotals[0];
                    lblSuccessCount.Text = "N/A";
                    rtxtResults.Text = xmlTotal.InnerText;
                }
                else if (xmlResult.Contains("unlicensed"))
                {
                    // Same handling as the incompatible reply: its text replaces the results and
                    // no count is shown.
                    xmlTotals = xml.GetElementsByTagName("unlicensed");
                    if (xmlTotals == null) return;
                    xmlTotal = xmlTotals[0];
                    lblSuccessCount.Text = "N/A";
                    rtxtResults.Text = xmlTotal.InnerText;
                }
                else if (xmlResult.Contains("Enquiries"))
                {
                    // Any reply containing "Enquiries" anywhere is shown whole with no success
                    // count, so enquiry results skip the attribute parsing below.
                    rtxtResults.Text = xmlResult; 
                }
                else
                {
                    // Maps the type to the summary element whose success and total attributes give
                    // the count. A type without a case leaves xmlTotals null, and the method
                    // returns before the reply is shown.
                    switch (cboDocumentTypes.Text)
                    {
                        case "Journal Entries":
                            xmlTotals = xml.GetElementsByTagName("journalEntries");
                            break;
                        case "Receipt & Payment Journals":
                            xmlTotals = xml.GetElementsByTagName("receiptAndPaymentJournals");
                            break;
                        case "Vendors":
                            xmlTotals = xml.GetElementsByTagName("vendors");
                            break;
                        case "Purchase Quotes":
                        case "Purchase Orders":
                        case "Purchase Order Enquiries":
                        case "Purchase Invoices":
                        case "Debit Notes":
                            xmlTotals = xml.GetElementsByTagName("documents");
                            break;
                        case "Payments":
                            xmlTotals = xml.GetElementsByTagName("payments");
                            break;
                        case "Customers":
                            xmlTotals = xml.GetElementsByTagName("customers");
                            break;
                        case "Sales Persons":
                            xmlTotals = xml.GetElementsByTagName("salesPersons");
                            break;
                        case "Sales Freehand Quotes":
                        case "Sales Quotes":
                        case "Sales Orders":
                        case "Sales Invoices":
                        case "Credit Notes":
                            xmlTotals = xml.GetElementsByTagName("documents");
                            break;
                        case "Sales Order Enquiries":
                        case "Sales Invoice Enquiries":
                            xmlTotals = xml.GetElementsByTagName("documentEnquiries");
                            break;
                        case "Receipts":
                            xmlTotals = xml.GetElementsByTagName("receipts");
                            break;
                        case "Inventory Items":
                            xmlTotals = xml.GetElementsByTagName("inventoryItems");
                            break;
                        case "Inventory Adjustments":
                            xmlTotals = xml.GetElementsByTagName("inventoryAdjustments");
                            break;
                        case "Goods Received":
                            xmlTotals = xml.GetElementsByTagName("documents");
                            break;
                        case "Inventory Transfers":
                            xmlTotals = xml.GetElementsByTagName("inventoryTransfers");
                            break;
                        case "Stock Pick":
                            xmlTotals = xml.GetElementsByTagName("documents");
                            break;
                        case "Departments":
                            xmlTotals = xml.GetElementsByTagName("departments");
                            break;
                    }

                    if (xmlTotals == null) return;
                    xmlTotal = xmlTotals[0];
                    // Reads the first matching element, which must carry both attributes. For
                    // example, success="3" and total="5" display as "3 of 5".
                    lblSuccessCount.Text = string.Format("{0} of {1}", xmlTotal.Attributes["success"].Value, xmlTotal.Attributes["total"].Value);
                    // Shows the reply after the ampersand step, but without the character
                    // stripping that was applied only to the parsed copy.
                    rtxtResults.Text = xmlResult;
                }

                #endregion
            }
            catch (Exception ex)
            {
                // Any exception thrown above, from reading the file, building the address, calling
                // either path or parsing the reply, is reported only by its message text.
                MessageBox.Show(ex.Message);
            }
        }

        /// <summary>
        /// Fills cboCustomer with the customer names stored in the database behind the setting
        /// named in txtSettingName.
        /// </summary>
        private void LoadCustomers()
        {
            try
            {
                // GetDetail looks the name up among the settings of the Integration application. A
                // null result ends the method and leaves the current list as it was.
                NorreLio.Integration.Configuration.Setting setting =
                    (new NorreLio.Integration.Configuration.
                         Settings(NorreLio.Integration.Configuration.Settings.ObberenApplication.Integration))
                        .GetDetail(txtSettingName.Text);

                if (setting == null) return;

                // The connection string comes from the setting itself, so picking another setting
                // reads customers from its own database.
                string strConn = setting.GetConnectionString();
                string strSQL = "select strCustName from tblCustomers";
                SqlConnection cnSQLConnect = new SqlConnection(strConn);
                SqlCommand cmdSQLCommand = new SqlCommand(strSQL, cnSQLConnect);

                // A newly created SqlConnection is closed, so this opens it on the first pass.
                if (cnSQLConnect.State != System.Data.ConnectionState.Open) cnSQLConnect.Open();

                // The list is cleared only after the connection has opened, so a connection
                // failure keeps the previous names. Duplicate names in the table are added as
                // separate entries.
                cboCustomer.Items.Clear();
                using (SqlDataReader dr = cmdSQLCommand.ExecuteReader())
                {
                    while (dr.Read())
                    {
                        // Only the first column is read. Convert.ToString turns a database null
                        // into an empty string.
                        cboCustomer.Items.Add(Convert.ToString(dr[0]));
                    }
                }
                // No customer is preselected, so cboCustomer.Text stays empty until the user picks
                // one.
                cboCustomer.SelectedIndex = -1;
            }
            catch (Exception ex)
            {
                // Setting lookup, connection and query errors are reported by message, and the
                // form stays usable.
                MessageBox.Show(ex.Message);
            }
        }
    }
}
