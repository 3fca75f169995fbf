namespace ixteNia
{
    partial class frmMain
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }

            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmMain));
            this.checkedListContextMenuStrip = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.loadDataToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.FTPgroupBox = new System.Windows.Forms.GroupBox();
            this.cmdCancelFtp = new System.Windows.Forms.Button();
            this.lblProgress = new System.Windows.Forms.Label();
            this.cmdIE = new System.Windows.Forms.Button();
            this.cmdTest = new System.Windows.Forms.Button();
            this.setupNameLabel = new System.Windows.Forms.Label();
            this.setupNameMaskedTextBox = new System.Windows.Forms.MaskedTextBox();
            this.label1 = new System.Windows.Forms.Label();
            this.FtpUserPassMaskedTextBox = new System.Windows.Forms.MaskedTextBox();
            this.userNameLabel = new System.Windows.Forms.Label();
            this.FtpUserNameMaskedTextBox = new System.Windows.Forms.MaskedTextBox();
            this.portLabel = new System.Windows.Forms.Label();
            this.FtpPortMaskedTextBox = new System.Windows.Forms.MaskedTextBox();
            this.ipLabel = new System.Windows.Forms.Label();
            this.FtpIPmaskedTextBox = new System.Windows.Forms.MaskedTextBox();
            this.disableFtpPassiveModeCheckBox = new System.Windows.Forms.CheckBox();
            this.PCListGroupBox = new System.Windows.Forms.GroupBox();
            this.pcListDataGridView = new System.Windows.Forms.DataGridView();
            this.DownPanel = new System.Windows.Forms.Panel();
            this.wizardGroupBox = new System.Windows.Forms.GroupBox();
            this.AllFormRadioButton = new System.Windows.Forms.RadioButton();
            this.wizardRadioButton = new System.Windows.Forms.RadioButton();
            this.UpPanel = new System.Windows.Forms.Panel();
            this.descLabel = new System.Windows.Forms.Label();
            this.setUpParamsGroupBox = new System.Windows.Forms.GroupBox();
            this.label2 = new System.Windows.Forms.Label();
            this.logLastLinesMaskedTextBox = new System.Windows.Forms.MaskedTextBox();
            this.setupFileArgumentsMaskedTextBox = new System.Windows.Forms.MaskedTextBox();
            this.lastLinesLbl = new System.Windows.Forms.Label();
            this.applicationGroupBox = new System.Windows.Forms.GroupBox();
            this.label7 = new System.Windows.Forms.Label();
            this.appArgumetsMaskedTextBox = new System.Windows.Forms.MaskedTextBox();
            this.label6 = new System.Windows.Forms.Label();
            this.appNameMaskedTextBox = new System.Windows.Forms.MaskedTextBox();
            this.winLoginGroupBox = new System.Windows.Forms.GroupBox();
            this.enableLockPcCheckBox = new System.Windows.Forms.CheckBox();
            this.enableAutoLoginCheckBox = new System.Windows.Forms.CheckBox();
            this.enableRestartCheckBox = new System.Windows.Forms.CheckBox();
            this.label5 = new System.Windows.Forms.Label();
            this.winDomainMaskedTextBox = new System.Windows.Forms.MaskedTextBox();
            this.label4 = new System.Windows.Forms.Label();
            this.winPassMaskedTextBox = new System.Windows.Forms.MaskedTextBox();
            this.label3 = new System.Windows.Forms.Label();
            this.winUserNameMaskedTextBox = new System.Windows.Forms.MaskedTextBox();
            this.mainToolStrip = new System.Windows.Forms.ToolStrip();
            this.ExecuteToolStripButton = new System.Windows.Forms.ToolStripButton();
            this.toolStripSeparator2 = new System.Windows.Forms.ToolStripSeparator();
            this.saveToolStripButton = new System.Windows.Forms.ToolStripButton();
            this.toolStripSeparator1 = new System.Windows.Forms.ToolStripSeparator();
            this.EditToolStripButton = new System.Windows.Forms.ToolStripButton();
            this.toolStripSeparator3 = new System.Windows.Forms.ToolStripSeparator();
            this.refreshToolStripButton = new System.Windows.Forms.ToolStripButton();
            this.nextToolStripButton = new System.Windows.Forms.ToolStripButton();
            this.cancelToolStripButton = new System.Windows.Forms.ToolStripButton();
            this.wizToolStripSeparator = new System.Windows.Forms.ToolStripSeparator();
            this.prevToolStripButton = new System.Windows.Forms.ToolStripButton();
            this.selectAllCheckBox = new System.Windows.Forms.CheckBox();
            this.mainTimer = new System.Windows.Forms.Timer(this.components);
            this.showExeStausCheckBox = new System.Windows.Forms.CheckBox();
            this.showAllRowsCheckBox = new System.Windows.Forms.CheckBox();
            this.PcListButtonsGroupBox = new System.Windows.Forms.GroupBox();
            this.executePasswordGroupBox = new System.Windows.Forms.GroupBox();
            this.showPassLabel = new System.Windows.Forms.Label();
            this.execPassMaskedTextBox = new System.Windows.Forms.MaskedTextBox();
            this.checkedListContextMenuStrip.SuspendLayout();
            this.FTPgroupBox.SuspendLayout();
            this.PCListGroupBox.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pcListDataGridView)).BeginInit();
            this.DownPanel.SuspendLayout();
            this.wizardGroupBox.SuspendLayout();
            this.UpPanel.SuspendLayout();
            this.setUpParamsGroupBox.SuspendLayout();
            this.applicationGroupBox.SuspendLayout();
            this.winLoginGroupBox.SuspendLayout();
            this.mainToolStrip.SuspendLayout();
            this.PcListButtonsGroupBox.SuspendLayout();
            this.executePasswordGroupBox.SuspendLayout();
            this.SuspendLayout();
            // 
            // checkedListContextMenuStrip
            // 
            this.checkedListContextMenuStrip.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.loadDataToolStripMenuItem});
            this.checkedListContextMenuStrip.Name = "checkedListContextMenuStrip";
            this.checkedListContextMenuStrip.Size = new System.Drawing.Size(127, 26);
            // 
            // loadDataToolStripMenuItem
            // 
            this.loadDataToolStripMenuItem.Name = "loadDataToolStripMenuItem";
            this.loadDataToolStripMenuItem.Size = new System.Drawing.Size(126, 22);
            this.loadDataToolStripMenuItem.Text = "Load data";
            this.loadDataToolStripMenuItem.Click += new System.EventHandler(this.loadDataToolStripMenuItem_Click);
            // 
            // FTPgroupBox
            // 
            this.FTPgroupBox.Controls.Add(this.cmdCancelFtp);
            this.FTPgroupBox.Controls.Add(this.lblProgress);
            this.FTPgroupBox.Controls.Add(this.cmdIE);
            this.FTPgroupBox.Controls.Add(this.cmdTest);
            this.FTPgroupBox.Controls.Add(this.setupNameLabel);
            this.FTPgroupBox.Controls.Add(this.setupNameMaskedTextBox);
            this.FTPgroupBox.Controls.Add(this.label1);
            this.FTPgroupBox.Controls.Add(this.FtpUserPassMaskedTextBox);
            this.FTPgroupBox.Controls.Add(this.userNameLabel);
            this.FTPgroupBox.Controls.Add(this.FtpUserNameMaskedTextBox);
            this.FTPgroupBox.Controls.Add(this.portLabel);
            this.FTPgroupBox.Controls.Add(this.FtpPortMaskedTextBox);
            this.FTPgroupBox.Controls.Add(this.ipLabel);
            this.FTPgroupBox.Controls.Add(this.FtpIPmaskedTextBox);
            this.FTPgroupBox.Controls.Add(this.disableFtpPassiveModeCheckBox);
            this.FTPgroupBox.ForeColor = System.Drawing.SystemColors.ControlText;
            this.FTPgroupBox.Location = new System.Drawing.Point(12, 252);
            this.FTPgroupBox.Name = "FTPgroupBox";
            this.FTPgroupBox.Size = new System.Drawing.Size(468, 102);
            this.FTPgroupBox.TabIndex = 2;
            this.FTPgroupBox.TabStop = false;
            this.FTPgroupBox.Text = "FTP - setup source location";
            // 
            // cmdCancelFtp
            // 
            this.cmdCancelFtp.Location = new System.Drawing.Point(404, 72);
            this.cmdCancelFtp.Name = "cmdCancelFtp";
            this.cmdCancelFtp.Size = new System.Drawing.Size(58, 20);
            this.cmdCancelFtp.TabIndex = 19;
            this.cmdCancelFtp.Text = "Cancel";
            this.cmdCancelFtp.UseVisualStyleBackColor = true;
            this.cmdCancelFtp.Click += new System.EventHandler(this.cmdCancelFtp_Click);
            // 
            // lblProgress
            // 
            this.lblProgress.AutoSize = true;
            this.lblProgress.Location = new System.Drawing.Point(338, 53);
            this.lblProgress.Name = "lblProgress";
            this.lblProgress.Size = new System.Drawing.Size(0, 13);
            this.lblProgress.TabIndex = 18;
            // 
            // cmdIE
            // 
            this.cmdIE.Location = new System.Drawing.Point(236, 69);
            this.cmdIE.Name = "cmdIE";
            this.cmdIE.Size = new System.Drawing.Size(92, 25);
            this.cmdIE.TabIndex = 17;
            this.cmdIE.Text = "Show source";
            this.cmdIE.UseVisualStyleBackColor = true;
            this.cmdIE.Click += new System.EventHandler(this.cmdIE_Click);
            // 
            // cmdTest
            // 
            this.cmdTest.Location = new System.Drawing.Point(338, 72);
            this.cmdTest.Name = "cmdTest";
            this.cmdTest.Size = new System.Drawing.Size(58, 20);
            this.cmdTest.TabIndex = 16;
            this.cmdTest.Text = "Test";
            this.cmdTest.UseVisualStyleBackColor = true;
            this.cmdTest.Click += new System.EventHandler(this.cmdTest_Click);
            // 
            // setupNameLabel
            // 
            this.setupNameLabel.AutoSize = true;
            this.setupNameLabel.Location = new System.Drawing.Point(11, 17);
            this.setupNameLabel.Name = "setupNameLabel";
            this.setupNameLabel.Size = new System.Drawing.Size(80, 13);
            this.setupNameLabel.TabIndex = 9;
            this.setupNameLabel.Text = "Setup file name";
            // 
            // setupNameMaskedTextBox
            // 
            this.setupNameMaskedTextBox.Location = new System.Drawing.Point(14, 33);
            this.setupNameMaskedTextBox.Name = "setupNameMaskedTextBox";
            this.setupNameMaskedTextBox.Size = new System.Drawing.Size(162, 20);
            this.setupNameMaskedTextBox.TabIndex = 8;
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(123, 56);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(77, 13);
            this.label1.TabIndex = 7;
            this.label1.Text = "User password";
            // 
            // FtpUserPassMaskedTextBox
            // 
            this.FtpUserPassMaskedTextBox.Location = new System.Drawing.Point(126, 72);
            this.FtpUserPassMaskedTextBox.Name = "FtpUserPassMaskedTextBox";
            this.FtpUserPassMaskedTextBox.Size = new System.Drawing.Size(104, 20);
            this.FtpUserPassMaskedTextBox.TabIndex = 6;
            // 
            // userNameLabel
            // 
            this.userNameLabel.AutoSize = true;
            this.userNameLabel.Location = new System.Drawing.Point(11, 56);
            this.userNameLabel.Name = "userNameLabel";
            this.userNameLabel.Size = new System.Drawing.Size(58, 13);
            this.userNameLabel.TabIndex = 5;
            this.userNameLabel.Text = "User name";
            // 
            // FtpUserNameMaskedTextBox
            // 
            this.FtpUserNameMaskedTextBox.Location = new System.Drawing.Point(14, 72);
            this.FtpUserNameMaskedTextBox.Name = "FtpUserNameMaskedTextBox";
            this.FtpUserNameMaskedTextBox.Size = new System.Drawing.Size(106, 20);
            this.FtpUserNameMaskedTextBox.TabIndex = 4;
            // 
            // portLabel
            // 
            this.portLabel.AutoSize = true;
            this.portLabel.Location = new System.Drawing.Point(420, 17);
            this.portLabel.Name = "portLabel";
            this.portLabel.Size = new System.Drawing.Size(26, 13);
            this.portLabel.TabIndex = 3;
            this.portLabel.Text = "Port";
            // 
            // FtpPortMaskedTextBox
            // 
            this.FtpPortMaskedTextBox.Location = new System.Drawing.Point(423, 33);
            this.FtpPortMaskedTextBox.Mask = "00000";
            this.FtpPortMaskedTextBox.Name = "FtpPortMaskedTextBox";
            this.FtpPortMaskedTextBox.Size = new System.Drawing.Size(39, 20);
            this.FtpPortMaskedTextBox.TabIndex = 2;
            // 
            // ipLabel
            // 
            this.ipLabel.AutoSize = true;
            this.ipLabel.Location = new System.Drawing.Point(188, 17);
            this.ipLabel.Name = "ipLabel";
            this.ipLabel.Size = new System.Drawing.Size(45, 13);
            this.ipLabel.TabIndex = 1;
            this.ipLabel.Text = "Address";
            // 
            // FtpIPmaskedTextBox
            // 
            this.FtpIPmaskedTextBox.Location = new System.Drawing.Point(186, 33);
            this.FtpIPmaskedTextBox.Name = "FtpIPmaskedTextBox";
            this.FtpIPmaskedTextBox.Size = new System.Drawing.Size(226, 20);
            this.FtpIPmaskedTextBox.TabIndex = 0;
            // 
            // disableFtpPassiveModeCheckBox
            // 
            this.disableFtpPassiveModeCheckBox.AutoSize = true;
            this.disableFtpPassiveModeCheckBox.Location = new System.Drawing.Point(335, 33);
            this.disableFtpPassiveModeCheckBox.Name = "disableFtpPassiveModeCheckBox";
            this.disableFtpPassiveModeCheckBox.Size = new System.Drawing.Size(129, 17);
            this.disableFtpPassiveModeCheckBox.TabIndex = 15;
            this.disableFtpPassiveModeCheckBox.Text = "Disable passive mode";
            this.disableFtpPassiveModeCheckBox.UseVisualStyleBackColor = true;
            this.disableFtpPassiveModeCheckBox.Visible = false;
            // 
            // PCListGroupBox
            // 
            this.PCListGroupBox.Controls.Add(this.pcListDataGridView);
            this.PCListGroupBox.Location = new System.Drawing.Point(15, 148);
            this.PCListGroupBox.Name = "PCListGroupBox";
            this.PCListGroupBox.Size = new System.Drawing.Size(210, 98);
            this.PCListGroupBox.TabIndex = 16;
            this.PCListGroupBox.TabStop = false;
            this.PCListGroupBox.Text = "PC list";
            // 
            // pcListDataGridView
            // 
            this.pcListDataGridView.AllowUserToAddRows = false;
            this.pcListDataGridView.AllowUserToDeleteRows = false;
            this.pcListDataGridView.AllowUserToResizeRows = false;
            this.pcListDataGridView.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill;
            this.pcListDataGridView.ContextMenuStrip = this.checkedListContextMenuStrip;
            this.pcListDataGridView.Dock = System.Windows.Forms.DockStyle.Fill;
            this.pcListDataGridView.Location = new System.Drawing.Point(3, 16);
            this.pcListDataGridView.Name = "pcListDataGridView";
            this.pcListDataGridView.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
            this.pcListDataGridView.Size = new System.Drawing.Size(204, 79);
            this.pcListDataGridView.TabIndex = 9;
            this.pcListDataGridView.DoubleClick += new System.EventHandler(this.pcListDataGridView_DoubleClick);
            this.pcListDataGridView.CellDoubleClick += new System.Windows.Forms.DataGridViewCellEventHandler(this.pcListDataGridView_CellDoubleClick);
            this.pcListDataGridView.SelectionChanged += new System.EventHandler(this.pcListDataGridView_SelectionChanged);
            // 
            // DownPanel
            // 
            this.DownPanel.Controls.Add(this.wizardGroupBox);
            this.DownPanel.Location = new System.Drawing.Point(12, 135);
            this.DownPanel.Name = "DownPanel";
            this.DownPanel.Size = new System.Drawing.Size(468, 433);
            this.DownPanel.TabIndex = 18;
            // 
            // wizardGroupBox
            // 
            this.wizardGroupBox.Controls.Add(this.AllFormRadioButton);
            this.wizardGroupBox.Controls.Add(this.wizardRadioButton);
            this.wizardGroupBox.Location = new System.Drawing.Point(222, 13);
            this.wizardGroupBox.Name = "wizardGroupBox";
            this.wizardGroupBox.Size = new System.Drawing.Size(170, 98);
            this.wizardGroupBox.TabIndex = 19;
            this.wizardGroupBox.TabStop = false;
            // 
            // AllFormRadioButton
            // 
            this.AllFormRadioButton.AutoSize = true;
            this.AllFormRadioButton.Location = new System.Drawing.Point(26, 51);
            this.AllFormRadioButton.Name = "AllFormRadioButton";
            this.AllFormRadioButton.Size = new System.Drawing.Size(59, 17);
            this.AllFormRadioButton.TabIndex = 1;
            this.AllFormRadioButton.TabStop = true;
            this.AllFormRadioButton.Text = "All form";
            this.AllFormRadioButton.UseVisualStyleBackColor = true;
            this.AllFormRadioButton.CheckedChanged += new System.EventHandler(this.AllFormRadioButton_CheckedChanged);
            // 
            // wizardRadioButton
            // 
            this.wizardRadioButton.AutoSize = true;
            this.wizardRadioButton.Location = new System.Drawing.Point(26, 28);
            this.wizardRadioButton.Name = "wizardRadioButton";
            this.wizardRadioButton.Size = new System.Drawing.Size(58, 17);
            this.wizardRadioButton.TabIndex = 0;
            this.wizardRadioButton.TabStop = true;
            this.wizardRadioButton.Text = "Wizard";
            this.wizardRadioButton.UseVisualStyleBackColor = true;
            this.wizardRadioButton.CheckedChanged += new System.EventHandler(this.wizardRadioButton_CheckedChanged);
            // 
            // UpPanel
            // 
            this.UpPanel.Controls.Add(this.descLabel);
            this.UpPanel.Location = new System.Drawing.Point(15, 24);
            this.UpPanel.Name = "UpPanel";
            this.UpPanel.Size = new System.Drawing.Size(465, 105);
            this.UpPanel.TabIndex = 18;
            // 
            // descLabel
            // 
            this.descLabel.AutoSize = true;
            this.descLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.descLabel.Font = new System.Drawing.Font("Microsoft Sans Serif", 10F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(177)));
            this.descLabel.Location = new System.Drawing.Point(0, 0);
            this.descLabel.Name = "descLabel";
            this.descLabel.Size = new System.Drawing.Size(79, 17);
            this.descLabel.TabIndex = 0;
            this.descLabel.Text = "Description";
            // 
            // setUpParamsGroupBox
            // 
            this.setUpParamsGroupBox.Controls.Add(this.label2);
            this.setUpParamsGroupBox.Controls.Add(this.logLastLinesMaskedTextBox);
            this.setUpParamsGroupBox.Controls.Add(this.setupFileArgumentsMaskedTextBox);
            this.setUpParamsGroupBox.Controls.Add(this.lastLinesLbl);
            this.setUpParamsGroupBox.Location = new System.Drawing.Point(12, 360);
            this.setUpParamsGroupBox.Name = "setUpParamsGroupBox";
            this.setUpParamsGroupBox.Size = new System.Drawing.Size(270, 82);
            this.setUpParamsGroupBox.TabIndex = 3;
            this.setUpParamsGroupBox.TabStop = false;
            this.setUpParamsGroupBox.Text = "Setup parameters";
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(9, 30);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(87, 13);
            this.label2.TabIndex = 11;
            this.label2.Text = "Setup arguments";
            // 
            // logLastLinesMaskedTextBox
            // 
            this.logLastLinesMaskedTextBox.Location = new System.Drawing.Point(225, 14);
            this.logLastLinesMaskedTextBox.Mask = "0000";
            this.logLastLinesMaskedTextBox.Name = "logLastLinesMaskedTextBox";
            this.logLastLinesMaskedTextBox.Size = new System.Drawing.Size(39, 20);
            this.logLastLinesMaskedTextBox.TabIndex = 15;
            this.logLastLinesMaskedTextBox.Visible = false;
            // 
            // setupFileArgumentsMaskedTextBox
            // 
            this.setupFileArgumentsMaskedTextBox.Location = new System.Drawing.Point(12, 46);
            this.setupFileArgumentsMaskedTextBox.Name = "setupFileArgumentsMaskedTextBox";
            this.setupFileArgumentsMaskedTextBox.Size = new System.Drawing.Size(204, 20);
            this.setupFileArgumentsMaskedTextBox.TabIndex = 10;
            // 
            // lastLinesLbl
            // 
            this.lastLinesLbl.AutoSize = true;
            this.lastLinesLbl.Location = new System.Drawing.Point(151, 17);
            this.lastLinesLbl.Name = "lastLinesLbl";
            this.lastLinesLbl.Size = new System.Drawing.Size(71, 13);
            this.lastLinesLbl.TabIndex = 16;
            this.lastLinesLbl.Text = "Log last lines:";
            this.lastLinesLbl.Visible = false;
            // 
            // applicationGroupBox
            // 
            this.applicationGroupBox.Controls.Add(this.label7);
            this.applicationGroupBox.Controls.Add(this.appArgumetsMaskedTextBox);
            this.applicationGroupBox.Controls.Add(this.label6);
            this.applicationGroupBox.Controls.Add(this.appNameMaskedTextBox);
            this.applicationGroupBox.Location = new System.Drawing.Point(12, 448);
            this.applicationGroupBox.Name = "applicationGroupBox";
            this.applicationGroupBox.Size = new System.Drawing.Size(176, 115);
            this.applicationGroupBox.TabIndex = 4;
            this.applicationGroupBox.TabStop = false;
            this.applicationGroupBox.Text = "Application to update";
            // 
            // label7
            // 
            this.label7.AutoSize = true;
            this.label7.Location = new System.Drawing.Point(9, 59);
            this.label7.Name = "label7";
            this.label7.Size = new System.Drawing.Size(111, 13);
            this.label7.TabIndex = 13;
            this.label7.Text = "Application arguments";
            // 
            // appArgumetsMaskedTextBox
            // 
            this.appArgumetsMaskedTextBox.Location = new System.Drawing.Point(12, 75);
            this.appArgumetsMaskedTextBox.Name = "appArgumetsMaskedTextBox";
            this.appArgumetsMaskedTextBox.Size = new System.Drawing.Size(148, 20);
            this.appArgumetsMaskedTextBox.TabIndex = 12;
            // 
            // label6
            // 
            this.label6.AutoSize = true;
            this.label6.Location = new System.Drawing.Point(9, 20);
            this.label6.Name = "label6";
            this.label6.Size = new System.Drawing.Size(88, 13);
            this.label6.TabIndex = 11;
            this.label6.Text = "Application name";
            // 
            // appNameMaskedTextBox
            // 
            this.appNameMaskedTextBox.Location = new System.Drawing.Point(12, 36);
            this.appNameMaskedTextBox.Name = "appNameMaskedTextBox";
            this.appNameMaskedTextBox.Size = new System.Drawing.Size(148, 20);
            this.appNameMaskedTextBox.TabIndex = 10;
            // 
            // winLoginGroupBox
            // 
            this.winLoginGroupBox.Controls.Add(this.enableLockPcCheckBox);
            this.winLoginGroupBox.Controls.Add(this.enableAutoLoginCheckBox);
            this.winLoginGroupBox.Controls.Add(this.enableRestartCheckBox);
            this.winLoginGroupBox.Controls.Add(this.label5);
            this.winLoginGroupBox.Controls.Add(this.winDomainMaskedTextBox);
            this.winLoginGroupBox.Controls.Add(this.label4);
            this.winLoginGroupBox.Controls.Add(this.winPassMaskedTextBox);
            this.winLoginGroupBox.Controls.Add(this.label3);
            this.winLoginGroupBox.Controls.Add(this.winUserNameMaskedTextBox);
            this.winLoginGroupBox.Location = new System.Drawing.Point(288, 360);
            this.winLoginGroupBox.Name = "winLoginGroupBox";
            this.winLoginGroupBox.Size = new System.Drawing.Size(192, 204);
            this.winLoginGroupBox.TabIndex = 5;
            this.winLoginGroupBox.TabStop = false;
            this.winLoginGroupBox.Text = "Windows auto login";
            // 
            // enableLockPcCheckBox
            // 
            this.enableLockPcCheckBox.AutoSize = true;
            this.enableLockPcCheckBox.Location = new System.Drawing.Point(13, 180);
            this.enableLockPcCheckBox.Name = "enableLockPcCheckBox";
            this.enableLockPcCheckBox.Size = new System.Drawing.Size(97, 17);
            this.enableLockPcCheckBox.TabIndex = 14;
            this.enableLockPcCheckBox.Text = "Enable lock pc";
            this.enableLockPcCheckBox.UseVisualStyleBackColor = true;
            // 
            // enableAutoLoginCheckBox
            // 
            this.enableAutoLoginCheckBox.AutoSize = true;
            this.enableAutoLoginCheckBox.Location = new System.Drawing.Point(13, 157);
            this.enableAutoLoginCheckBox.Name = "enableAutoLoginCheckBox";
            this.enableAutoLoginCheckBox.Size = new System.Drawing.Size(161, 17);
            this.enableAutoLoginCheckBox.TabIndex = 13;
            this.enableAutoLoginCheckBox.Text = "Enable permanent auto login";
            this.enableAutoLoginCheckBox.UseVisualStyleBackColor = true;
            // 
            // enableRestartCheckBox
            // 
            this.enableRestartCheckBox.AutoSize = true;
            this.enableRestartCheckBox.Location = new System.Drawing.Point(13, 136);
            this.enableRestartCheckBox.Name = "enableRestartCheckBox";
            this.enableRestartCheckBox.Size = new System.Drawing.Size(106, 17);
            this.enableRestartCheckBox.TabIndex = 12;
            this.enableRestartCheckBox.Text = "Enable pc restart";
            this.enableRestartCheckBox.UseVisualStyleBackColor = true;
            // 
            // label5
            // 
            this.label5.AutoSize = true;
            this.label5.Location = new System.Drawing.Point(10, 94);
            this.label5.Name = "label5";
            this.label5.Size = new System.Drawing.Size(72, 13);
            this.label5.TabIndex = 11;
            this.label5.Text = "Domain name";
            // 
            // winDomainMaskedTextBox
            // 
            this.winDomainMaskedTextBox.Location = new System.Drawing.Point(13, 110);
            this.winDomainMaskedTextBox.Name = "winDomainMaskedTextBox";
            this.winDomainMaskedTextBox.Size = new System.Drawing.Size(162, 20);
            this.winDomainMaskedTextBox.TabIndex = 10;
            // 
            // label4
            // 
            this.label4.AutoSize = true;
            this.label4.Location = new System.Drawing.Point(8, 55);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(77, 13);
            this.label4.TabIndex = 9;
            this.label4.Text = "User password";
            // 
            // winPassMaskedTextBox
            // 
            this.winPassMaskedTextBox.Location = new System.Drawing.Point(11, 71);
            this.winPassMaskedTextBox.Name = "winPassMaskedTextBox";
            this.winPassMaskedTextBox.Size = new System.Drawing.Size(164, 20);
            this.winPassMaskedTextBox.TabIndex = 8;
            this.winPassMaskedTextBox.UseSystemPasswordChar = true;
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Location = new System.Drawing.Point(6, 16);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(58, 13);
            this.label3.TabIndex = 7;
            this.label3.Text = "User name";
            // 
            // winUserNameMaskedTextBox
            // 
            this.winUserNameMaskedTextBox.Location = new System.Drawing.Point(9, 32);
            this.winUserNameMaskedTextBox.Name = "winUserNameMaskedTextBox";
            this.winUserNameMaskedTextBox.Size = new System.Drawing.Size(164, 20);
            this.winUserNameMaskedTextBox.TabIndex = 6;
            // 
            // mainToolStrip
            // 
            this.mainToolStrip.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.mainToolStrip.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.ExecuteToolStripButton,
            this.toolStripSeparator2,
            this.saveToolStripButton,
            this.toolStripSeparator1,
            this.EditToolStripButton,
            this.toolStripSeparator3,
            this.refreshToolStripButton,
            this.nextToolStripButton,
            this.cancelToolStripButton,
            this.wizToolStripSeparator,
            this.prevToolStripButton});
            this.mainToolStrip.Location = new System.Drawing.Point(0, 614);
            this.mainToolStrip.Name = "mainToolStrip";
            this.mainToolStrip.Size = new System.Drawing.Size(494, 25);
            this.mainToolStrip.TabIndex = 6;
            this.mainToolStrip.DoubleClick += new System.EventHandler(this.mainToolStrip_DoubleClick);
            // 
            // ExecuteToolStripButton
            // 
            this.ExecuteToolStripButton.Image = ((System.Drawing.Image)(resources.GetObject("ExecuteToolStripButton.Image")));
            this.ExecuteToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.ExecuteToolStripButton.Name = "ExecuteToolStripButton";
            this.ExecuteToolStripButton.Size = new System.Drawing.Size(67, 22);
            this.ExecuteToolStripButton.Text = "Execute";
            this.ExecuteToolStripButton.Click += new System.EventHandler(this.ExecuteToolStripButton_Click);
            // 
            // toolStripSeparator2
            // 
            this.toolStripSeparator2.Name = "toolStripSeparator2";
            this.toolStripSeparator2.Size = new System.Drawing.Size(6, 25);
            // 
            // saveToolStripButton
            // 
            this.saveToolStripButton.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right;
            this.saveToolStripButton.Enabled = false;
            this.saveToolStripButton.Image = ((System.Drawing.Image)(resources.GetObject("saveToolStripButton.Image")));
            this.saveToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.saveToolStripButton.Name = "saveToolStripButton";
            this.saveToolStripButton.Size = new System.Drawing.Size(51, 22);
            this.saveToolStripButton.Text = "Save";
            this.saveToolStripButton.Click += new System.EventHandler(this.saveToolStripButton_Click);
            // 
            // toolStripSeparator1
            // 
            this.toolStripSeparator1.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right;
            this.toolStripSeparator1.Name = "toolStripSeparator1";
            this.toolStripSeparator1.Size = new System.Drawing.Size(6, 25);
            // 
            // EditToolStripButton
            // 
            this.EditToolStripButton.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right;
            this.EditToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text;
            this.EditToolStripButton.Image = ((System.Drawing.Image)(resources.GetObject("EditToolStripButton.Image")));
            this.EditToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.EditToolStripButton.Name = "EditToolStripButton";
            this.EditToolStripButton.Size = new System.Drawing.Size(31, 22);
            this.EditToolStripButton.Text = "Edit";
            this.EditToolStripButton.Click += new System.EventHandler(this.EditToolStripButton_Click);
            // 
            // toolStripSeparator3
            // 
            this.toolStripSeparator3.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right;
            this.toolStripSeparator3.Name = "toolStripSeparator3";
            this.toolStripSeparator3.Size = new System.Drawing.Size(6, 25);
            // 
            // refreshToolStripButton
            // 
            this.refreshToolStripButton.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right;
            this.refreshToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text;
            this.refreshToolStripButton.Image = ((System.Drawing.Image)(resources.GetObject("refreshToolStripButton.Image")));
            this.refreshToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.refreshToolStripButton.Name = "refreshToolStripButton";
            this.refreshToolStripButton.Size = new System.Drawing.Size(50, 22);
            this.refreshToolStripButton.Text = "Refresh";
            this.refreshToolStripButton.Click += new System.EventHandler(this.refreshToolStripButton_Click);
            // 
            // nextToolStripButton
            // 
            this.nextToolStripButton.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right;
            this.nextToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text;
            this.nextToolStripButton.Image = ((System.Drawing.Image)(resources.GetObject("nextToolStripButton.Image")));
            this.nextToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.nextToolStripButton.Name = "nextToolStripButton";
            this.nextToolStripButton.Size = new System.Drawing.Size(46, 22);
            this.nextToolStripButton.Text = "Next >";
            this.nextToolStripButton.Visible = false;
            this.nextToolStripButton.Click += new System.EventHandler(this.nextToolStripButton_Click);
            // 
            // cancelToolStripButton
            // 
            this.cancelToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text;
            this.cancelToolStripButton.Image = ((System.Drawing.Image)(resources.GetObject("cancelToolStripButton.Image")));
            this.cancelToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.cancelToolStripButton.Name = "cancelToolStripButton";
            this.cancelToolStripButton.Size = new System.Drawing.Size(89, 22);
            this.cancelToolStripButton.Text = "Stop Executing";
            this.cancelToolStripButton.Click += new System.EventHandler(this.cancelToolStripButton_Click);
            // 
            // wizToolStripSeparator
            // 
            this.wizToolStripSeparator.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right;
            this.wizToolStripSeparator.Name = "wizToolStripSeparator";
            this.wizToolStripSeparator.Size = new System.Drawing.Size(6, 25);
            // 
            // prevToolStripButton
            // 
            this.prevToolStripButton.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right;
            this.prevToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text;
            this.prevToolStripButton.Image = ((System.Drawing.Image)(resources.GetObject("prevToolStripButton.Image")));
            this.prevToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.prevToolStripButton.Name = "prevToolStripButton";
            this.prevToolStripButton.Size = new System.Drawing.Size(47, 22);
            this.prevToolStripButton.Text = "< Back";
            this.prevToolStripButton.Visible = false;
            this.prevToolStripButton.Click += new System.EventHandler(this.prevToolStripButton_Click);
            // 
            // selectAllCheckBox
            // 
            this.selectAllCheckBox.AutoSize = true;
            this.selectAllCheckBox.Location = new System.Drawing.Point(12, 9);
            this.selectAllCheckBox.Name = "selectAllCheckBox";
            this.selectAllCheckBox.Size = new System.Drawing.Size(69, 17);
            this.selectAllCheckBox.TabIndex = 7;
            this.selectAllCheckBox.Text = "Select all";
            this.selectAllCheckBox.UseVisualStyleBackColor = true;
            this.selectAllCheckBox.CheckedChanged += new System.EventHandler(this.selectAllCheckBox_CheckedChanged);
            // 
            // mainTimer
            // 
            this.mainTimer.Interval = 30000;
            this.mainTimer.Tick += new System.EventHandler(this.mainTimer_Tick);
            // 
            // showExeStausCheckBox
            // 
            this.showExeStausCheckBox.AutoSize = true;
            this.showExeStausCheckBox.Location = new System.Drawing.Point(144, 9);
            this.showExeStausCheckBox.Name = "showExeStausCheckBox";
            this.showExeStausCheckBox.Size = new System.Drawing.Size(105, 17);
            this.showExeStausCheckBox.TabIndex = 14;
            this.showExeStausCheckBox.Text = "Show app status";
            this.showExeStausCheckBox.UseVisualStyleBackColor = true;
            this.showExeStausCheckBox.CheckedChanged += new System.EventHandler(this.showExeStausCheckBox_CheckedChanged);
            // 
            // showAllRowsCheckBox
            // 
            this.showAllRowsCheckBox.AutoSize = true;
            this.showAllRowsCheckBox.Location = new System.Drawing.Point(289, 9);
            this.showAllRowsCheckBox.Name = "showAllRowsCheckBox";
            this.showAllRowsCheckBox.Size = new System.Drawing.Size(118, 17);
            this.showAllRowsCheckBox.TabIndex = 15;
            this.showAllRowsCheckBox.Text = "Show detailed rows";
            this.showAllRowsCheckBox.UseVisualStyleBackColor = true;
            this.showAllRowsCheckBox.CheckedChanged += new System.EventHandler(this.showAllRowsCheckBox_CheckedChanged);
            // 
            // PcListButtonsGroupBox
            // 
            this.PcListButtonsGroupBox.Controls.Add(this.selectAllCheckBox);
            this.PcListButtonsGroupBox.Controls.Add(this.showAllRowsCheckBox);
            this.PcListButtonsGroupBox.Controls.Add(this.showExeStausCheckBox);
            this.PcListButtonsGroupBox.Location = new System.Drawing.Point(12, 578);
            this.PcListButtonsGroupBox.Name = "PcListButtonsGroupBox";
            this.PcListButtonsGroupBox.Size = new System.Drawing.Size(468, 32);
            this.PcListButtonsGroupBox.TabIndex = 17;
            this.PcListButtonsGroupBox.TabStop = false;
            // 
            // executePasswordGroupBox
            // 
            this.executePasswordGroupBox.Controls.Add(this.showPassLabel);
            this.executePasswordGroupBox.Controls.Add(this.execPassMaskedTextBox);
            this.executePasswordGroupBox.Location = new System.Drawing.Point(194, 448);
            this.executePasswordGroupBox.Name = "executePasswordGroupBox";
            this.executePasswordGroupBox.Size = new System.Drawing.Size(93, 115);
            this.executePasswordGroupBox.TabIndex = 19;
            this.executePasswordGroupBox.TabStop = false;
            this.executePasswordGroupBox.Text = "execute password";
            // 
            // showPassLabel
            // 
            this.showPassLabel.AutoSize = true;
            this.showPassLabel.Location = new System.Drawing.Point(17, 70);
            this.showPassLabel.Name = "showPassLabel";
            this.showPassLabel.Size = new System.Drawing.Size(0, 13);
            this.showPassLabel.TabIndex = 10;
            // 
            // execPassMaskedTextBox
            // 
            this.execPassMaskedTextBox.Location = new System.Drawing.Point(9, 36);
            this.execPassMaskedTextBox.Name = "execPassMaskedTextBox";
            this.execPassMaskedTextBox.Size = new System.Drawing.Size(71, 20);
            this.execPassMaskedTextBox.TabIndex = 9;
            this.execPassMaskedTextBox.UseSystemPasswordChar = true;
            this.execPassMaskedTextBox.DoubleClick += new System.EventHandler(this.execPassMaskedTextBox_DoubleClick);
            // 
            // frmMain
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(494, 639);
            this.Controls.Add(this.executePasswordGroupBox);
            this.Controls.Add(this.FTPgroupBox);
            this.Controls.Add(this.PcListButtonsGroupBox);
            this.Controls.Add(this.mainToolStrip);
            this.Controls.Add(this.applicationGroupBox);
            this.Controls.Add(this.setUpParamsGroupBox);
            this.Controls.Add(this.winLoginGroupBox);
            this.Controls.Add(this.UpPanel);
            this.Controls.Add(this.PCListGroupBox);
            this.Controls.Add(this.DownPanel);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.Name = "frmMain";
            this.Text = "Security manager";
            this.Load += new System.EventHandler(this.frmMain_Load);
            this.DoubleClick += new System.EventHandler(this.frmMain_DoubleClick);
            this.checkedListContextMenuStrip.ResumeLayout(false);
            this.FTPgroupBox.ResumeLayout(false);
            this.FTPgroupBox.PerformLayout();
            this.PCListGroupBox.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.pcListDataGridView)).EndInit();
            this.DownPanel.ResumeLayout(false);
            this.wizardGroupBox.ResumeLayout(false);
            this.wizardGroupBox.PerformLayout();
            this.UpPanel.ResumeLayout(false);
            this.UpPanel.PerformLayout();
            this.setUpParamsGroupBox.ResumeLayout(false);
            this.setUpParamsGroupBox.PerformLayout();
            this.applicationGroupBox.ResumeLayout(false);
            this.applicationGroupBox.PerformLayout();
            this.winLoginGroupBox.ResumeLayout(false);
            this.winLoginGroupBox.PerformLayout();
            this.mainToolStrip.ResumeLayout(false);
            this.mainToolStrip.PerformLayout();
            this.PcListButtonsGroupBox.ResumeLayout(false);
            this.PcListButtonsGroupBox.PerformLayout();
            this.executePasswordGroupBox.ResumeLayout(false);
            this.executePasswordGroupBox.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.GroupBox FTPgroupBox;
        private System.Windows.Forms.GroupBox setUpParamsGroupBox;
        private System.Windows.Forms.GroupBox applicationGroupBox;
        private System.Windows.Forms.GroupBox winLoginGroupBox;
        private System.Windows.Forms.ToolStrip mainToolStrip;
        private System.Windows.Forms.ToolStripButton ExecuteToolStripButton;
        private System.Windows.Forms.Label ipLabel;
        private System.Windows.Forms.Label portLabel;
        private System.Windows.Forms.MaskedTextBox FtpPortMaskedTextBox;
        private System.Windows.Forms.Label userNameLabel;
        private System.Windows.Forms.MaskedTextBox FtpUserNameMaskedTextBox;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.MaskedTextBox FtpUserPassMaskedTextBox;
        private System.Windows.Forms.Label setupNameLabel;
        private System.Windows.Forms.MaskedTextBox setupNameMaskedTextBox;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.MaskedTextBox setupFileArgumentsMaskedTextBox;
        private System.Windows.Forms.Label label5;
        private System.Windows.Forms.MaskedTextBox winDomainMaskedTextBox;
        private System.Windows.Forms.Label label4;
        private System.Windows.Forms.MaskedTextBox winPassMaskedTextBox;
        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.MaskedTextBox winUserNameMaskedTextBox;
        private System.Windows.Forms.MaskedTextBox FtpIPmaskedTextBox;
        private System.Windows.Forms.Label label6;
        private System.Windows.Forms.MaskedTextBox appNameMaskedTextBox;
        private System.Windows.Forms.ToolStripSeparator toolStripSeparator2;
        private System.Windows.Forms.ToolStripButton saveToolStripButton;
        private System.Windows.Forms.Label label7;
        private System.Windows.Forms.MaskedTextBox appArgumetsMaskedTextBox;
        private System.Windows.Forms.CheckBox selectAllCheckBox;
        private System.Windows.Forms.ToolStripSeparator toolStripSeparator1;
        private System.Windows.Forms.ToolStripButton EditToolStripButton;
        private System.Windows.Forms.ContextMenuStrip checkedListContextMenuStrip;
        private System.Windows.Forms.ToolStripMenuItem loadDataToolStripMenuItem;
        private System.Windows.Forms.Timer mainTimer;
        private System.Windows.Forms.ToolStripButton refreshToolStripButton;
        private System.Windows.Forms.ToolStripSeparator toolStripSeparator3;
        private System.Windows.Forms.ToolStripButton cancelToolStripButton;
        private System.Windows.Forms.DataGridView pcListDataGridView;
        private System.Windows.Forms.CheckBox enableRestartCheckBox;
        private System.Windows.Forms.CheckBox enableAutoLoginCheckBox;
        private System.Windows.Forms.CheckBox showExeStausCheckBox;
        private System.Windows.Forms.CheckBox enableLockPcCheckBox;
        private System.Windows.Forms.CheckBox disableFtpPassiveModeCheckBox;
        private System.Windows.Forms.Button cmdTest;
        private System.Windows.Forms.Button cmdIE;
        private System.Windows.Forms.Label lblProgress;
        private System.Windows.Forms.Button cmdCancelFtp;
        private System.Windows.Forms.Label lastLinesLbl;
        private System.Windows.Forms.MaskedTextBox logLastLinesMaskedTextBox;
        private System.Windows.Forms.CheckBox showAllRowsCheckBox;
        private System.Windows.Forms.GroupBox PCListGroupBox;
        private System.Windows.Forms.GroupBox PcListButtonsGroupBox;
        private System.Windows.Forms.Panel UpPanel;
        private System.Windows.Forms.Panel DownPanel;
        private System.Windows.Forms.Label descLabel;
        private System.Windows.Forms.ToolStripButton nextToolStripButton;
        private System.Windows.Forms.ToolStripButton prevToolStripButton;
        private System.Windows.Forms.ToolStripSeparator wizToolStripSeparator;
        private System.Windows.Forms.GroupBox wizardGroupBox;
        private System.Windows.Forms.RadioButton AllFormRadioButton;
        private System.Windows.Forms.RadioButton wizardRadioButton;
        private System.Windows.Forms.GroupBox executePasswordGroupBox;
        private System.Windows.Forms.MaskedTextBox execPassMaskedTextBox;
        private System.Windows.Forms.Label showPassLabel;
    }
}
