namespace ObberenTest
{
    partial class frmMain
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmMain));
            this.lblFileName = new System.Windows.Forms.Label();
            this.txtFileName = new System.Windows.Forms.TextBox();
            this.btnOpenFile = new System.Windows.Forms.Button();
            this.btnPostHTTP = new System.Windows.Forms.Button();
            this.lblInfo = new System.Windows.Forms.Label();
            this.btnPostDirect = new System.Windows.Forms.Button();
            this.openFileDialog = new System.Windows.Forms.OpenFileDialog();
            this.gbxResults = new System.Windows.Forms.GroupBox();
            this.lblSuccessCount = new System.Windows.Forms.Label();
            this.lblSuccess = new System.Windows.Forms.Label();
            this.rtxtResults = new System.Windows.Forms.RichTextBox();
            this.btnClear = new System.Windows.Forms.Button();
            this.lblDocumentTypes = new System.Windows.Forms.Label();
            this.cboDocumentTypes = new System.Windows.Forms.ComboBox();
            this.lblURL = new System.Windows.Forms.Label();
            this.txtProtocol = new System.Windows.Forms.TextBox();
            this.txtURLDetail = new System.Windows.Forms.TextBox();
            this.txtService = new System.Windows.Forms.TextBox();
            this.chkAll = new System.Windows.Forms.CheckBox();
            this.lblSettingNames = new System.Windows.Forms.Label();
            this.lblVersion = new System.Windows.Forms.Label();
            this.lblRangeFrom = new System.Windows.Forms.Label();
            this.dtpRangeFrom = new System.Windows.Forms.DateTimePicker();
            this.dtpRangeTo = new System.Windows.Forms.DateTimePicker();
            this.lblRangeTo = new System.Windows.Forms.Label();
            this.chkDefaultOnly = new System.Windows.Forms.CheckBox();
            this.txtSettingName = new System.Windows.Forms.TextBox();
            this.btnSettings = new System.Windows.Forms.Button();
            this.chkWebstoreOnly = new System.Windows.Forms.CheckBox();
            this.cmbList = new System.Windows.Forms.ComboBox();
            this.cboCustomer = new System.Windows.Forms.ComboBox();
            this.lblCustomer = new System.Windows.Forms.Label();
            this.gbxResults.SuspendLayout();
            this.SuspendLayout();
            // 
            // lblFileName
            // 
            this.lblFileName.AutoSize = true;
            this.lblFileName.Location = new System.Drawing.Point(12, 28);
            this.lblFileName.Name = "lblFileName";
            this.lblFileName.Size = new System.Drawing.Size(60, 13);
            this.lblFileName.TabIndex = 0;
            this.lblFileName.Text = "File Name:";
            // 
            // txtFileName
            // 
            this.txtFileName.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.txtFileName.Enabled = false;
            this.txtFileName.Location = new System.Drawing.Point(78, 25);
            this.txtFileName.Multiline = true;
            this.txtFileName.Name = "txtFileName";
            this.txtFileName.Size = new System.Drawing.Size(598, 54);
            this.txtFileName.TabIndex = 1;
            this.txtFileName.TextChanged += new System.EventHandler(this.txtFileName_TextChanged);
            // 
            // btnOpenFile
            // 
            this.btnOpenFile.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnOpenFile.Location = new System.Drawing.Point(682, 23);
            this.btnOpenFile.Name = "btnOpenFile";
            this.btnOpenFile.Size = new System.Drawing.Size(51, 23);
            this.btnOpenFile.TabIndex = 2;
            this.btnOpenFile.Text = "Open";
            this.btnOpenFile.UseVisualStyleBackColor = true;
            this.btnOpenFile.Click += new System.EventHandler(this.btnOpenFile_Click);
            // 
            // btnPostHTTP
            // 
            this.btnPostHTTP.Enabled = false;
            this.btnPostHTTP.Location = new System.Drawing.Point(606, 109);
            this.btnPostHTTP.Name = "btnPostHTTP";
            this.btnPostHTTP.Size = new System.Drawing.Size(127, 23);
            this.btnPostHTTP.TabIndex = 11;
            this.btnPostHTTP.Tag = "HTTP";
            this.btnPostHTTP.Text = "Post XML Over HTTP";
            this.btnPostHTTP.UseVisualStyleBackColor = true;
            this.btnPostHTTP.Click += new System.EventHandler(this.btnPost_Click);
            // 
            // lblInfo
            // 
            this.lblInfo.AutoSize = true;
            this.lblInfo.BackColor = System.Drawing.SystemColors.Control;
            this.lblInfo.ForeColor = System.Drawing.SystemColors.GrayText;
            this.lblInfo.Location = new System.Drawing.Point(166, 9);
            this.lblInfo.Name = "lblInfo";
            this.lblInfo.Size = new System.Drawing.Size(365, 13);
            this.lblInfo.TabIndex = 7;
            this.lblInfo.Text = "Select the XML file that will be posted to the integration components.";
            this.lblInfo.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // btnPostDirect
            // 
            this.btnPostDirect.Enabled = false;
            this.btnPostDirect.Location = new System.Drawing.Point(606, 84);
            this.btnPostDirect.Name = "btnPostDirect";
            this.btnPostDirect.Size = new System.Drawing.Size(127, 23);
            this.btnPostDirect.TabIndex = 10;
            this.btnPostDirect.Tag = "DIRECT";
            this.btnPostDirect.Text = "Post XML Directly";
            this.btnPostDirect.UseVisualStyleBackColor = true;
            this.btnPostDirect.Click += new System.EventHandler(this.btnPost_Click);
            // 
            // openFileDialog
            // 
            this.openFileDialog.Filter = "XML Files|*.xml";
            // 
            // gbxResults
            // 
            this.gbxResults.Controls.Add(this.lblSuccessCount);
            this.gbxResults.Controls.Add(this.lblSuccess);
            this.gbxResults.Controls.Add(this.rtxtResults);
            this.gbxResults.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.gbxResults.Location = new System.Drawing.Point(12, 204);
            this.gbxResults.Name = "gbxResults";
            this.gbxResults.Size = new System.Drawing.Size(721, 360);
            this.gbxResults.TabIndex = 16;
            this.gbxResults.TabStop = false;
            this.gbxResults.Text = "Results";
            // 
            // lblSuccessCount
            // 
            this.lblSuccessCount.AutoSize = true;
            this.lblSuccessCount.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblSuccessCount.Location = new System.Drawing.Point(115, 20);
            this.lblSuccessCount.Name = "lblSuccessCount";
            this.lblSuccessCount.Size = new System.Drawing.Size(27, 13);
            this.lblSuccessCount.TabIndex = 1;
            this.lblSuccessCount.Text = "N/A";
            // 
            // lblSuccess
            // 
            this.lblSuccess.AutoSize = true;
            this.lblSuccess.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblSuccess.Location = new System.Drawing.Point(6, 20);
            this.lblSuccess.Name = "lblSuccess";
            this.lblSuccess.Size = new System.Drawing.Size(103, 13);
            this.lblSuccess.TabIndex = 0;
            this.lblSuccess.Text = "Document Success:";
            // 
            // rtxtResults
            // 
            this.rtxtResults.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.rtxtResults.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.rtxtResults.Location = new System.Drawing.Point(6, 49);
            this.rtxtResults.Name = "rtxtResults";
            this.rtxtResults.ReadOnly = true;
            this.rtxtResults.Size = new System.Drawing.Size(709, 311);
            this.rtxtResults.TabIndex = 2;
            this.rtxtResults.Text = "";
            // 
            // btnClear
            // 
            this.btnClear.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnClear.Location = new System.Drawing.Point(682, 52);
            this.btnClear.Name = "btnClear";
            this.btnClear.Size = new System.Drawing.Size(51, 23);
            this.btnClear.TabIndex = 3;
            this.btnClear.Text = "Clear";
            this.btnClear.UseVisualStyleBackColor = true;
            this.btnClear.Click += new System.EventHandler(this.btnClear_Click);
            // 
            // lblDocumentTypes
            // 
            this.lblDocumentTypes.AutoSize = true;
            this.lblDocumentTypes.Location = new System.Drawing.Point(12, 88);
            this.lblDocumentTypes.Name = "lblDocumentTypes";
            this.lblDocumentTypes.Size = new System.Drawing.Size(89, 13);
            this.lblDocumentTypes.TabIndex = 4;
            this.lblDocumentTypes.Text = "Document Type:";
            // 
            // cboDocumentTypes
            // 
            this.cboDocumentTypes.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cboDocumentTypes.FormattingEnabled = true;
            this.cboDocumentTypes.Location = new System.Drawing.Point(107, 85);
            this.cboDocumentTypes.Name = "cboDocumentTypes";
            this.cboDocumentTypes.Size = new System.Drawing.Size(251, 21);
            this.cboDocumentTypes.TabIndex = 5;
            this.cboDocumentTypes.SelectedIndexChanged += new System.EventHandler(this.cboDocumentTypes_SelectedIndexChanged);
            // 
            // lblURL
            // 
            this.lblURL.AutoSize = true;
            this.lblURL.Location = new System.Drawing.Point(12, 170);
            this.lblURL.Name = "lblURL";
            this.lblURL.Size = new System.Drawing.Size(30, 13);
            this.lblURL.TabIndex = 12;
            this.lblURL.Text = "URL:";
            // 
            // txtProtocol
            // 
            this.txtProtocol.Location = new System.Drawing.Point(9, 53);
            this.txtProtocol.Name = "txtProtocol";
            this.txtProtocol.Size = new System.Drawing.Size(40, 22);
            this.txtProtocol.TabIndex = 13;
            this.txtProtocol.Text = "http://";
            this.txtProtocol.Visible = false;
            // 
            // txtURLDetail
            // 
            this.txtURLDetail.Location = new System.Drawing.Point(153, 167);
            this.txtURLDetail.Name = "txtURLDetail";
            this.txtURLDetail.Size = new System.Drawing.Size(245, 22);
            this.txtURLDetail.TabIndex = 14;
            this.txtURLDetail.Text = "localhost/Obberen.Services";
            this.txtURLDetail.TextChanged += new System.EventHandler(this.txtURLDetail_TextChanged);
            // 
            // txtService
            // 
            this.txtService.Location = new System.Drawing.Point(404, 167);
            this.txtService.Name = "txtService";
            this.txtService.ReadOnly = true;
            this.txtService.Size = new System.Drawing.Size(87, 22);
            this.txtService.TabIndex = 15;
            this.txtService.Text = "/Processing.svc";
            // 
            // chkAll
            // 
            this.chkAll.AutoSize = true;
            this.chkAll.Location = new System.Drawing.Point(366, 87);
            this.chkAll.Name = "chkAll";
            this.chkAll.Size = new System.Drawing.Size(72, 17);
            this.chkAll.TabIndex = 6;
            this.chkAll.Text = "Get All ...";
            this.chkAll.UseVisualStyleBackColor = true;
            this.chkAll.CheckedChanged += new System.EventHandler(this.chkAll_CheckedChanged);
            // 
            // lblSettingNames
            // 
            this.lblSettingNames.AutoSize = true;
            this.lblSettingNames.Location = new System.Drawing.Point(12, 115);
            this.lblSettingNames.Name = "lblSettingNames";
            this.lblSettingNames.Size = new System.Drawing.Size(79, 13);
            this.lblSettingNames.TabIndex = 8;
            this.lblSettingNames.Text = "Setting Name:";
            // 
            // lblVersion
            // 
            this.lblVersion.AutoSize = true;
            this.lblVersion.ForeColor = System.Drawing.SystemColors.GrayText;
            this.lblVersion.Location = new System.Drawing.Point(611, 142);
            this.lblVersion.Name = "lblVersion";
            this.lblVersion.Size = new System.Drawing.Size(48, 13);
            this.lblVersion.TabIndex = 17;
            this.lblVersion.Text = "Version:";
            // 
            // lblRangeFrom
            // 
            this.lblRangeFrom.AutoSize = true;
            this.lblRangeFrom.Location = new System.Drawing.Point(364, 88);
            this.lblRangeFrom.Name = "lblRangeFrom";
            this.lblRangeFrom.Size = new System.Drawing.Size(36, 13);
            this.lblRangeFrom.TabIndex = 18;
            this.lblRangeFrom.Text = "From:";
            // 
            // dtpRangeFrom
            // 
            this.dtpRangeFrom.Location = new System.Drawing.Point(406, 84);
            this.dtpRangeFrom.Name = "dtpRangeFrom";
            this.dtpRangeFrom.Size = new System.Drawing.Size(194, 22);
            this.dtpRangeFrom.TabIndex = 19;
            // 
            // dtpRangeTo
            // 
            this.dtpRangeTo.Location = new System.Drawing.Point(406, 112);
            this.dtpRangeTo.Name = "dtpRangeTo";
            this.dtpRangeTo.Size = new System.Drawing.Size(194, 22);
            this.dtpRangeTo.TabIndex = 20;
            // 
            // lblRangeTo
            // 
            this.lblRangeTo.AutoSize = true;
            this.lblRangeTo.Location = new System.Drawing.Point(364, 115);
            this.lblRangeTo.Name = "lblRangeTo";
            this.lblRangeTo.Size = new System.Drawing.Size(22, 13);
            this.lblRangeTo.TabIndex = 21;
            this.lblRangeTo.Text = "To:";
            // 
            // chkDefaultOnly
            // 
            this.chkDefaultOnly.AutoSize = true;
            this.chkDefaultOnly.Location = new System.Drawing.Point(366, 114);
            this.chkDefaultOnly.Name = "chkDefaultOnly";
            this.chkDefaultOnly.Size = new System.Drawing.Size(112, 17);
            this.chkDefaultOnly.TabIndex = 22;
            this.chkDefaultOnly.Text = "Get Default Only";
            this.chkDefaultOnly.UseVisualStyleBackColor = true;
            this.chkDefaultOnly.Visible = false;
            this.chkDefaultOnly.CheckedChanged += new System.EventHandler(this.chkDefaultOnly_CheckedChanged);
            // 
            // txtSettingName
            // 
            this.txtSettingName.Location = new System.Drawing.Point(107, 110);
            this.txtSettingName.Name = "txtSettingName";
            this.txtSettingName.ReadOnly = true;
            this.txtSettingName.Size = new System.Drawing.Size(213, 22);
            this.txtSettingName.TabIndex = 23;
            this.txtSettingName.TextChanged += new System.EventHandler(this.txtSettingName_TextChanged);
            // 
            // btnSettings
            // 
            this.btnSettings.Location = new System.Drawing.Point(326, 110);
            this.btnSettings.Name = "btnSettings";
            this.btnSettings.Size = new System.Drawing.Size(32, 23);
            this.btnSettings.TabIndex = 24;
            this.btnSettings.Text = "...";
            this.btnSettings.UseVisualStyleBackColor = true;
            this.btnSettings.Click += new System.EventHandler(this.btnSettings_Click);
            // 
            // chkWebstoreOnly
            // 
            this.chkWebstoreOnly.AutoSize = true;
            this.chkWebstoreOnly.Location = new System.Drawing.Point(366, 114);
            this.chkWebstoreOnly.Name = "chkWebstoreOnly";
            this.chkWebstoreOnly.Size = new System.Drawing.Size(109, 17);
            this.chkWebstoreOnly.TabIndex = 25;
            this.chkWebstoreOnly.Text = "Get Webstore ...";
            this.chkWebstoreOnly.UseVisualStyleBackColor = true;
            this.chkWebstoreOnly.Visible = false;
            // 
            // cmbList
            // 
            this.cmbList.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbList.FormattingEnabled = true;
            this.cmbList.Items.AddRange(new object[] {
            "http://",
            "https://"});
            this.cmbList.Location = new System.Drawing.Point(75, 167);
            this.cmbList.Name = "cmbList";
            this.cmbList.Size = new System.Drawing.Size(72, 21);
            this.cmbList.TabIndex = 26;
            // 
            // cboCustomer
            // 
            this.cboCustomer.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cboCustomer.FormattingEnabled = true;
            this.cboCustomer.Location = new System.Drawing.Point(429, 139);
            this.cboCustomer.Name = "cboCustomer";
            this.cboCustomer.Size = new System.Drawing.Size(171, 21);
            this.cboCustomer.TabIndex = 28;
            // 
            // lblCustomer
            // 
            this.lblCustomer.AutoSize = true;
            this.lblCustomer.Location = new System.Drawing.Point(364, 142);
            this.lblCustomer.Name = "lblCustomer";
            this.lblCustomer.Size = new System.Drawing.Size(59, 13);
            this.lblCustomer.TabIndex = 27;
            this.lblCustomer.Text = "Customer:";
            // 
            // frmMain
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(743, 575);
            this.Controls.Add(this.cboCustomer);
            this.Controls.Add(this.lblCustomer);
            this.Controls.Add(this.cmbList);
            this.Controls.Add(this.chkWebstoreOnly);
            this.Controls.Add(this.btnSettings);
            this.Controls.Add(this.txtSettingName);
            this.Controls.Add(this.chkDefaultOnly);
            this.Controls.Add(this.lblRangeTo);
            this.Controls.Add(this.dtpRangeFrom);
            this.Controls.Add(this.lblRangeFrom);
            this.Controls.Add(this.lblVersion);
            this.Controls.Add(this.dtpRangeTo);
            this.Controls.Add(this.lblSettingNames);
            this.Controls.Add(this.chkAll);
            this.Controls.Add(this.txtService);
            this.Controls.Add(this.txtURLDetail);
            this.Controls.Add(this.txtProtocol);
            this.Controls.Add(this.lblURL);
            this.Controls.Add(this.cboDocumentTypes);
            this.Controls.Add(this.lblDocumentTypes);
            this.Controls.Add(this.btnClear);
            this.Controls.Add(this.gbxResults);
            this.Controls.Add(this.btnPostDirect);
            this.Controls.Add(this.lblInfo);
            this.Controls.Add(this.btnPostHTTP);
            this.Controls.Add(this.btnOpenFile);
            this.Controls.Add(this.txtFileName);
            this.Controls.Add(this.lblFileName);
            this.Font = new System.Drawing.Font("Segoe UI", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.MaximumSize = new System.Drawing.Size(761, 614);
            this.MinimizeBox = false;
            this.Name = "frmMain";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Zaltetro API Test App";
            this.Load += new System.EventHandler(this.frmMain_Load);
            this.gbxResults.ResumeLayout(false);
            this.gbxResults.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.Label lblFileName;
        private System.Windows.Forms.TextBox txtFileName;
        private System.Windows.Forms.Button btnOpenFile;
        private System.Windows.Forms.Button btnPostHTTP;
        private System.Windows.Forms.Label lblInfo;
        private System.Windows.Forms.Button btnPostDirect;
        private System.Windows.Forms.OpenFileDialog openFileDialog;
        private System.Windows.Forms.GroupBox gbxResults;
        private System.Windows.Forms.RichTextBox rtxtResults;
        private System.Windows.Forms.Label lblSuccess;
        private System.Windows.Forms.Button btnClear;
        private System.Windows.Forms.Label lblSuccessCount;
        private System.Windows.Forms.Label lblDocumentTypes;
        private System.Windows.Forms.ComboBox cboDocumentTypes;
        private System.Windows.Forms.Label lblURL;
        private System.Windows.Forms.TextBox txtProtocol;
        private System.Windows.Forms.TextBox txtURLDetail;
        private System.Windows.Forms.TextBox txtService;
        private System.Windows.Forms.CheckBox chkAll;
        private System.Windows.Forms.Label lblSettingNames;
        private System.Windows.Forms.Label lblVersion;
        private System.Windows.Forms.Label lblRangeFrom;
        private System.Windows.Forms.DateTimePicker dtpRangeFrom;
        private System.Windows.Forms.DateTimePicker dtpRangeTo;
        private System.Windows.Forms.Label lblRangeTo;
        private System.Windows.Forms.CheckBox chkDefaultOnly;
        private System.Windows.Forms.TextBox txtSettingName;
        private System.Windows.Forms.Button btnSettings;
        private System.Windows.Forms.CheckBox chkWebstoreOnly;
        private System.Windows.Forms.ComboBox cmbList;
        private System.Windows.Forms.ComboBox cboCustomer;
        private System.Windows.Forms.Label lblCustomer;
    }
}
