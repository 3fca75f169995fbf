/*
 * Main window of a tool that records and starts remote setup runs on a list of PCs. The user picks
 * PCs in a grid and fills in an FTP source, setup arguments, an application to start afterwards
 * and Windows login data; Save writes records per selected PC and Execute starts them. Storage and
 * execution go through clsAdminQueue, clsPc and clsParam, plus shared state in clsGlobal, and the
 * form passes itself to those calls. The same controls serve two layouts: an all-form mode, and a
 * wizard in which showControl moves one group box at a time into DownPanel as clsGlobal.wizardStep
 * goes from -1 (mode choice) to 6 (progress view). Flags in clsGlobal keep handlers from reacting
 * to the form's own changes, and mainTimer refreshes the grid every 30 seconds once it has been
 * started.
 */
namespace ixteNia
{
    using System;
    using System.Diagnostics;
    using System.IO;
    using System.Windows.Forms;

    public partial class frmMain : Form
    {
        /// <summary>
        /// Holds the Stop/Restart state of the cancel button and is passed to cancelRemoteUpdate.
        /// It is true after an execute starts and whenever enableForm locks the form, and each
        /// successful cancel flips it.
        /// </summary>
        private bool canceled = true;
        
        /// <summary>
        /// Builds the controls from the designer code. On Unix it then hooks MouseDown on every
        /// MaskedTextBox found one level below the form's direct children, which covers the group
        /// boxes' fields.
        /// </summary>
        public frmMain()
        {
            InitializeComponent();

            // Mono 6.8 gives a clicked MaskedTextBox no keyboard after a focused one was removed
            // (showControl) or had the focus when a message box was shown; so the click gives it here.
            if (Environment.OSVersion.Platform == PlatformID.Unix)
            {
                // Only two levels are walked: the form's children (group boxes and panels) and
                // their children. A MaskedTextBox nested any deeper would get no handler.
                foreach (Control box in this.Controls)
                {
                    foreach (Control field in box.Controls)
                    {
                        if (field is MaskedTextBox)
                        {
                            field.MouseDown += new MouseEventHandler(this.maskedTextBox_MouseDown);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Gives keyboard focus to the clicked masked box explicitly. Without this the box could be
        /// clicked and still not receive typing.
        /// </summary>
        private void maskedTextBox_MouseDown(object sender, MouseEventArgs e)
        {
            ((Control)sender).Focus();
        }

        /// <summary>
        /// This property and the string and bool properties below read and write the controls
        /// directly and keep no copy. The controls are private, so the classes that receive this
        /// form as an argument can reach the field values only through these public members.
        /// </summary>
        public string SetupFileName
        {
            get
            {
                return this.setupNameMaskedTextBox.Text;
            }

            set
            {
                this.setupNameMaskedTextBox.Text = value;
            }
        }

        public string FtpIP
        {
            get
            {
                return this.FtpIPmaskedTextBox.Text;
            }

            set
            {
                this.FtpIPmaskedTextBox.Text = value;
            }
        }

        /// <summary>
        /// The designer mask "00000" lets only digits be typed, at most five. Text holds whatever
        /// was typed, so a partly filled port still passes the non-empty check in checkFielsValid.
        /// </summary>
        public string FtpPort
        {
            get
            {
                return this.FtpPortMaskedTextBox.Text;
            }

            set
            {
                this.FtpPortMaskedTextBox.Text = value;
            }
        }

        public string FtpUserName
        {
            get
            {
                return this.FtpUserNameMaskedTextBox.Text;
            }

            set
            {
                this.FtpUserNameMaskedTextBox.Text = value;
            }
        }

        public string FtpPassword
        {
            get
            {
                return this.FtpUserPassMaskedTextBox.Text;
            }

            set
            {
                this.FtpUserPassMaskedTextBox.Text = value;
            }
        }

        public string SetupArguments
        {
            get
            {
                return this.setupFileArgumentsMaskedTextBox.Text;
            }

            set
            {
                this.setupFileArgumentsMaskedTextBox.Text = value;
            }
        }

        public string AppNameToStart
        {
            get
            {
                return this.appNameMaskedTextBox.Text;
            }

            set
            {
                this.appNameMaskedTextBox.Text = value;
            }
        }

        public string AppArgumentsToStart
        {
            get
            {
                return this.appArgumetsMaskedTextBox.Text;
            }

            set
            {
                this.appArgumetsMaskedTextBox.Text = value;
            }
        }

        public string WinUserName
        {
            get
            {
                return this.winUserNameMaskedTextBox.Text;
            }

            set
            {
                this.winUserNameMaskedTextBox.Text = value;
            }
        }

        public string WinPassword
        {
            get
            {
                return this.winPassMaskedTextBox.Text;
            }

            set
            {
                this.winPassMaskedTextBox.Text = value;
            }
        }

        public string WinDomainName
        {
            get
            {
                return this.winDomainMaskedTextBox.Text;
            }

            set
            {
                this.winDomainMaskedTextBox.Text = value;
            }
        }

        public bool EnablePcRestart
        {
            get
            {
                return this.enableRestartCheckBox.Checked;
            }

            set
            {
                this.enableRestartCheckBox.Checked = value;
            }
        }

        public bool EnableAutoLogin
        {
            get { return this.enableAutoLoginCheckBox.Checked; }
            set { this.enableAutoLoginCheckBox.Checked = value; }
        }

        public bool EnableLockPc
        {
            get { return this.enableLockPcCheckBox.Checked; }
            set { this.enableLockPcCheckBox.Checked = value; }
        }

        public bool DisableFtpPassive
        {
            get { return this.disableFtpPassiveModeCheckBox.Checked; }
            set { this.disableFtpPassiveModeCheckBox.Checked = value; }
        }

        /// <summary>
        /// Refresh repaints the label at once, so a progress text set from a long call made on the
        /// UI thread appears right away instead of at the next paint.
        /// </summary>
        public string LblProgress
        {
            get
            {
                return this.lblProgress.Text;
            }

            set
            {
                this.lblProgress.Text = value;
                this.lblProgress.Refresh();
            }
        }

        /// <summary>
        /// Backs the "0000" masked box, which starts hidden and is shown or hidden by
        /// double-clicking the form background.
        /// </summary>
        public string LogLastLinesNumber
        {
            get { return this.logLastLinesMaskedTextBox.Text; }
            set { this.logLastLinesMaskedTextBox.Text = value; }
        }

        public bool showExeStaus
        {
            get { return this.showExeStausCheckBox.Checked;}
            set { this.showExeStausCheckBox.Checked = value; }
        }

        /// <summary>
        /// Checks three FTP fields in order: the setup name must contain ".exe", the address must
        /// contain ".", and the port must be non-empty. Because each check runs only if the one
        /// before passed, at most one "Missing value" box appears. For example, an empty address
        /// stops the chain there, and the port is not looked at.
        /// </summary>
        private bool isFtpValid()
        {
            bool br = false;
            br = this.checkFielsValid(this.setupNameMaskedTextBox, ".exe");
            if (br)
            {
                br = this.checkFielsValid(this.FtpIPmaskedTextBox, ".");
            }

            if (br)
            {
                br = this.checkFielsValid(this.FtpPortMaskedTextBox, "");
            }

            return br;
        }

        /// <summary>
        /// Full validation for Save. It first requires a selected PC, then the FTP fields, then
        /// setup arguments containing "/prm", an application name containing ".exe" and non-empty
        /// application arguments. The first failure ends the chain.
        /// </summary>
        private bool isFormValid()
        {
            bool br = false;
            br = this.isPcListValid();
            if (br)
            {
                br = this.isFtpValid();
            }

            if (br)
            {
                br = this.checkFielsValid(this.setupFileArgumentsMaskedTextBox, "/prm");
            }

            if (br)
            {
                br = this.checkFielsValid(this.appNameMaskedTextBox, ".exe");
            }

            if (br)
            {
                br = this.checkFielsValid(this.appArgumetsMaskedTextBox, "");
            }

            // Windows user name and password are required only when restart is enabled. The domain
            // field is never checked.
            if (this.enableRestartCheckBox.Checked)
            {
                if (br)
                {
                    br = this.checkFielsValid(this.winUserNameMaskedTextBox, "");
                }

                if (br)
                {
                    br = this.checkFielsValid(this.winPassMaskedTextBox, "");
                }
            }

            return br;
        }

        /// <summary>
        /// Wraps isCheckedItems and shows the "no PCs selected" message when it returns false. Both
        /// Save and wizard step 0 use this.
        /// </summary>
        private bool isPcListValid()
        {
            bool br = false;
            br = this.isCheckedItems();
            if (!br)
            {
                MessageBox.Show(
                    "No pc's where selected in the list!",
                    "Save",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Asterisk);
            }

            return br;
        }

        /// <summary>
        /// A field passes when its trimmed text is non-empty and, if oContainStr is non-empty,
        /// contains it anywhere, ignoring case. For example, " Setup.EXE " passes for ".exe", and
        /// "/PRM quiet" passes for "/prm". An empty oContainStr only demands non-empty text. On
        /// failure it shows a message, moves focus to the box and colours it Aqua; on success it
        /// resets the colour to white.
        /// </summary>
        private bool checkFielsValid(MaskedTextBox oControl, string oContainStr)
        {
            bool ok = false;
            if (oControl.Text.Trim().Length > 0)
            {
                if (oContainStr.Length > 0)
                {
                    if (oControl.Text.Trim().ToUpper().IndexOf(oContainStr.ToUpper()) >= 0)
                    {
                        ok = true;
                    }
                    else
                    {
                        ok = false;
                    }
                }
                else
                {
                    ok = true;
                }
            }
            else
            {
                ok = false;
            }

            if (ok)
            {
                oControl.BackColor = System.Drawing.Color.White;
                return true;
            }
            else
            {
                MessageBox.Show(
                    "Missing value",
                    "Missing value",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Error);
                oControl.Focus();
                oControl.BackColor = System.Drawing.Color.Aqua;
                return false;
            }
        }

        private void frmMain_Load(object sender, EventArgs e)
        {
            try
            {
                // While isLoading is set, pcListDataGridView_SelectionChanged skips loading, so
                // filling the grid and selecting its first row here does not start extra loads.
                clsGlobal.isLoading = true;
                
                string ver = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString();
                clsGlobal.logErr("remoteUpdtManagerLog ver", ver);
                this.Text = this.Text + " - " + ver;

                // Starts with the edit groups disabled and Save off, so nothing can be changed
                // until Edit is pressed or the wizard reaches step 0.
                this.enableForm(false);
                
                // If the parameters cannot be loaded, or clsGlobal.IsAppRunning reports true, the
                // form is closed.
                bool br = clsGlobal.reloadParams();
                if (!br)
                {
                    MessageBox.Show(
                        "Can not load params",
                        "Load",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Error);
                    this.Close();
                }

                if (clsGlobal.IsAppRunning())
                {
                    this.Close();
                }

                // Fills the grid with the false flag; wizard step 0 and refreshPcList use true.
                this.refreshList(false);

                // Selects and loads the first PC silently (withMsg false), so the fields show that
                // PC's saved data on start.
                if (this.pcListDataGridView.Rows.Count > 0)
                {
                    this.pcListDataGridView.Rows[0].Selected = true;
                    this.loadRowData(false);
                }

                // Opens on the mode choice page. It is assumed that clsGlobal.wizardStep starts at
                // -1 to match, because wizNext adds one from there.
                this.wizardStep(-1);
                clsGlobal.isLoading = false;
            }
            catch (Exception ex)
            {
                // The flag is cleared here as well, so an exception during loading does not leave
                // selection changes ignored for the rest of the session.
                clsGlobal.isLoading = false;
                clsGlobal.logErr("ERROR frmMain_Load", ex.Message);
                MessageBox.Show(
                    ex.Message,
                    "Load",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// Shows the page for one wizard position. First it switches the tool strip to Next/Back
        /// only; then each case calls showControl with a prompt and the group box for that step.
        /// Positions: -1 mode choice, 0 PC list, 1 FTP, 2 setup arguments, 3 application, 4 Windows
        /// login, 5 Save/Execute with password, 6 the PC list again as the progress view. Any other
        /// value only changes the tool strip. Exceptions are logged only.
        /// </summary>
        private void wizardStep(int oPos)
        {
            try
            {
                this.enableToolStrip(false);
                switch (oPos)
                {
                    case -1:
                        this.showControl("Please select working mode", this.wizardGroupBox, oPos);
                        break;

                    case 0:
                        // Step 0 enables the edit groups, so in wizard mode the fields can be
                        // changed without pressing Edit.
                        this.enableForm(true);
                        this.showControl(
                            "Please select the pc you want to update." + Environment.NewLine + "You can select multiple rows.",
                            this.PCListGroupBox,
                            oPos);
                        this.refreshList(true);
                        break;

                    case 1:
                        this.showControl(
                            "Pleae insert Ftp site info to download setup file from." + Environment.NewLine + "You can test your Ftp site by pressing test.",
                            this.FTPgroupBox,
                            oPos);
                        break;

                    case 2:
                        this.showControl(
                            "Pleae insert setup file parameters.",
                            this.setUpParamsGroupBox,
                            oPos);
                        break;

                    case 3:
                        this.showControl(
                            "Pleae insert application name and parameters to run after setup.",
                            this.applicationGroupBox,
                            oPos);
                        break;

                    case 4:
                        this.showControl(
                            "Pleae insert windows logon credentials in case restart is needed.",
                            this.winLoginGroupBox,
                            oPos);
                        break;

                    case 5:
                        this.showControl(
                            "Pleae press Save to save changes."
                                + Environment.NewLine + "Press Execute to start remote update."
                                +  Environment.NewLine + "Password is needed to execute.",
                            this.executePasswordGroupBox,
                            oPos);
                        break;

                    // Step 6 reuses the PC list box. showControl tells it apart from step 0 by
                    // oPos and shows the status and detail checkboxes instead of Select all.
                    case 6:
                        this.showControl(
                            "Execution progress",
                            this.PCListGroupBox,
                            oPos);
                        break;

                    default:
                        break;
                }
            }
            catch (Exception ex)
            {
                clsGlobal.logErr("ERROR wizardStep", ex.Message);
            }
        }

        /// <summary>
        /// Hides every group box and the Execute and Save buttons, shows Next and Back and the
        /// three grid checkboxes, then puts oControl alone into DownPanel, filling it. The later
        /// branches adjust this for the Save/Execute page and the PC list.
        /// </summary>
        private void showControl(string oDesc, Control oControl, int oPos)
        {
            this.executePasswordGroupBox.Visible = false;
            this.wizardGroupBox.Visible = false;
            this.winLoginGroupBox.Visible = false;
            this.FTPgroupBox.Visible = false;
            this.setUpParamsGroupBox.Visible = false;
            this.applicationGroupBox.Visible = false;
            this.PcListButtonsGroupBox.Visible = false;
            this.PCListGroupBox.Visible = false;
            this.winLoginGroupBox.Visible = false;

            this.ExecuteToolStripButton.Visible = false;
            this.saveToolStripButton.Visible = false;
            this.nextToolStripButton.Visible = true;
            this.prevToolStripButton.Visible = true;

            this.showExeStausCheckBox.Visible = true;
            this.showAllRowsCheckBox.Visible = true;
            this.selectAllCheckBox.Visible = true;

            this.descLabel.Text = oDesc;
            oControl.Visible = true;
            oControl.Dock = DockStyle.Fill;

            // Clearing the panel first leaves only the current step's box in it. Adding a control
            // that belongs to the form moves it into the panel, so after a few steps the group
            // boxes sit inside DownPanel instead of on the form.
            this.DownPanel.Controls.Clear();
            this.DownPanel.Controls.Add(oControl);

            // Step 5 is the last input page: Save and Execute appear and Next is hidden. Execute
            // moves on to step 6 through wizNext.
            if (oPos == 5)
            {
                this.saveToolStripButton.Visible = true;
                this.ExecuteToolStripButton.Visible = true;
                this.nextToolStripButton.Visible = false;
            }
            else if (oControl.Name == "PCListGroupBox")
            {
                // Both uses of the PC list dock the checkbox group under the grid. The progress
                // view (6) hides Next and Select all and keeps the status and detail checkboxes;
                // step 0 keeps only Select all.
                if (oPos == 6)
                {
                    this.nextToolStripButton.Visible = false;
                    this.PcListButtonsGroupBox.Visible = true;
                    this.selectAllCheckBox.Visible = false;
                }
                else
                {
                    this.PcListButtonsGroupBox.Visible = true;
                    this.showExeStausCheckBox.Visible = false;
                    this.showAllRowsCheckBox.Visible = false;
                }

                this.PcListButtonsGroupBox.Dock = DockStyle.Bottom;
                this.DownPanel.Controls.Add(this.PcListButtonsGroupBox);
            }
        }

        /// <summary>
        /// Makes every input group box and checkbox visible and brings back the normal tool strip.
        /// It is used only when the all-form mode is chosen on the mode page, so the group boxes
        /// keep the positions set in the designer.
        /// </summary>
        private void returnToAllFormMode()
        {
            this.wizardGroupBox.Visible = false;
            this.executePasswordGroupBox.Visible = true;
            this.winLoginGroupBox.Visible = true;
            this.FTPgroupBox.Visible = true;
            this.setUpParamsGroupBox.Visible = true;
            this.applicationGroupBox.Visible = true;
            this.PcListButtonsGroupBox.Visible = true;
            this.PCListGroupBox.Visible = true;
            this.winLoginGroupBox.Visible = true;

            this.showExeStausCheckBox.Visible = true;
            this.showAllRowsCheckBox.Visible = true;
            this.selectAllCheckBox.Visible = true;

            this.enableToolStrip(true);
        }

        /// <summary>
        /// Swaps between the normal buttons (Save, Edit, Stop, Execute, Refresh and their
        /// separators) and the wizard buttons (Next, Back and their separator). The two sets are
        /// always shown opposite to each other.
        /// </summary>
        private void enableToolStrip(bool oEnb)
        {
            this.saveToolStripButton.Visible = oEnb;
            this.EditToolStripButton.Visible = oEnb;
            this.cancelToolStripButton.Visible = oEnb;
            this.ExecuteToolStripButton.Visible = oEnb;
            this.refreshToolStripButton.Visible = oEnb;

            this.toolStripSeparator1.Visible = oEnb;
            this.toolStripSeparator2.Visible = oEnb;
            this.toolStripSeparator3.Visible = oEnb;
            this.wizToolStripSeparator.Visible = !oEnb;

            this.nextToolStripButton.Visible = !oEnb;
            this.prevToolStripButton.Visible = !oEnb;
        }

        /// <summary>
        /// Has clsPc fill the grid, passing the update flag through, then sets every column the
        /// fill produced to read-only so cells cannot be edited in place. A failure is logged and
        /// the grid is left as the fill left it.
        /// </summary>
        private void refreshList(bool oUpdate)
        {
            try
            {
                clsPc cPc = new clsPc();
                cPc.fillListDataGridView(this.pcListDataGridView, oUpdate);
                for (int i = 0; i < this.pcListDataGridView.ColumnCount; i++)
                {
                    this.pcListDataGridView.Columns[i].ReadOnly = true;
                }
            }
            catch (Exception ex)
            {
                clsGlobal.logErr("ERROR refreshList update=" + oUpdate.ToString(), ex.Message);
            }
        }

        /// <summary>
        /// Returns the index of the first selected row, or 0 when nothing is selected or the grid
        /// is empty. The caller cannot tell these cases from a real selection of row 0.
        /// </summary>
        private int getSelectedRowIndex()
        {
            int oRow = 0;
            for (int i = 0; i < this.pcListDataGridView.Rows.Count; i++)
            {
                if (this.pcListDataGridView.Rows[i].Selected)
                {
                    oRow = i;
                    break;
                }
            }

            return oRow;
        }

        /// <summary>
        /// Selects only row oRow and reads its ID. If oRow is past the end, row 0 is selected
        /// instead but no ID is taken. For example, asking for row 5 with 3 rows selects row 0 and
        /// loads nothing.
        /// </summary>
        private void setSelectedRowByIndex(int oRow)
        {
            bool isSelected = false;
            int pcID = 0;
            for (int i = 0; i < this.pcListDataGridView.Rows.Count; i++)
            {
                if (i == oRow)
                {
                    this.pcListDataGridView.Rows[i].Selected = true;
                    pcID = clsGlobal.oTi(this.pcListDataGridView.Rows[i].Cells["ID"].Value);
                    isSelected = true;
                }
                else
                {
                    this.pcListDataGridView.Rows[i].Selected = false;
                }
            }

            if (!isSelected && this.pcListDataGridView.Rows.Count > 0)
            {
                this.pcListDataGridView.Rows[0].Selected = true;
            }

            // An ID of 0 means no row matched, so no data is loaded into the fields. A failed load
            // is logged but not shown to the user.
            if (pcID > 0)
            {
                clsAdminQueue cAdmin = new clsAdminQueue();
                bool rb = cAdmin.loadData(pcID, this);
                if (!rb)
                {
                    clsGlobal.logErr("ERROR setSelectedRowByIndex cAdmin.loadData", string.Empty);
                }
            }
        }
        
        /// <summary>
        /// Selects or clears every row to match the checkbox. Selected rows are the PCs that Save,
        /// Execute and Stop act on.
        /// </summary>
        private void selectAllCheckBox_CheckedChanged(object sender, EventArgs e)
        {
            bool isSelected = this.selectAllCheckBox.Checked;
            for (int i = 0; i < this.pcListDataGridView.Rows.Count; i++)
            {
                this.pcListDataGridView.Rows[i].Selected = isSelected;
            }
        }

        private void saveToolStripButton_Click(object sender, EventArgs e)
        {
            try
            {
                // Records are written only after the whole form passes validation. Each selected
                // row then gets its own createRemoteUpdateRecords call with this form as the
                // source of the field values.
                if (this.isFormValid())
                {
                    bool haveError = false;
                    for (int i = 0; i < this.pcListDataGridView.Rows.Count; i++)
                    {
                        if (this.pcListDataGridView.Rows[i].Selected)
                        {
                            int oPcID = clsGlobal.oTi(this.pcListDataGridView.Rows[i].Cells["ID"].Value);
                            clsAdminQueue cAdmin = new clsAdminQueue();
                            bool b = cAdmin.createRemoteUpdateRecords(oPcID, this);
                            // A failure for one PC is logged under its "PC name" cell, and the
                            // loop goes on with the remaining rows, so a partial save is possible.
                            if (!b)
                            {
                                haveError = true;
                                clsGlobal.logErr(
                                    "ERROR Save failed",
                                    "Pc name=" + clsGlobal.oTs(this.pcListDataGridView.Rows[i].Cells["PC name"].Value));
                            }
                        }
                    }

                    if (haveError)
                    {
                        // After a save, with or without errors, the form is locked again, which
                        // turns Save off. Execute treats an enabled Save as a sign of unsaved
                        // edits.
                        this.enableForm(false);
                        MessageBox.Show(
                            "Some pc's saved with error",
                            "Save",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error);
                    }
                    else if (this.isCheckedItems())
                    {
                        this.enableForm(false);
                        MessageBox.Show(
                            "Saved successfully",
                            "Save",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Asterisk);
                    }
                    else
                    {
                        MessageBox.Show(
                            "No pc's where selected in the list!",
                            "Save",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Asterisk);
                    }

                    // Refreshes the grid so the new statuses show, and starts the 30-second timer.
                    this.refreshPcList();
                }
            }
            catch (Exception ex)
            {
                clsGlobal.logErr("ERROR saveToolStripButton", ex.Message);
                MessageBox.Show(
                    ex.Message,
                    "Save",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// Keeps the selected row position across a full reload: a plain fill, then an update fill
        /// with the timer paused, then reselection. The position is restored by index, not by ID,
        /// so if the row order changes a different PC is selected.
        /// </summary>
        private void createAndRefresh()
        {
            int row = this.getSelectedRowIndex();
            this.refreshList(false);
            this.refreshPcList();
            this.setSelectedRowByIndex(row);
        }

        /// <summary>
        /// A PC counts as chosen when its grid row is selected; there is no checkbox column.
        /// </summary>
        private bool isCheckedItems()
        {
            for (int i = 0; i < this.pcListDataGridView.Rows.Count; i++)
            {
                if (this.pcListDataGridView.Rows[i].Selected)
                {
                    return true;
                }
            }

            return false;
        }

        private void ExecuteToolStripButton_Click(object sender, EventArgs e)
        {
            try
            {
                // Execute requires a password only when the grid has rows. The expected text is
                // the grid's row count followed by "!", so with 12 rows the trimmed password must
                // be "12!". An empty box never matches.
                if (this.pcListDataGridView.Rows.Count > 0)
                {
                    string passString = string.Empty;
                    string execString = clsGlobal.oTs(this.pcListDataGridView.Rows.Count) + "!";
                    if (this.execPassMaskedTextBox.Text.Trim().Length > 0)
                    {
                        passString = clsGlobal.oTs(this.execPassMaskedTextBox.Text.Trim());
                    }

                    if (passString != execString)
                    {
                        MessageBox.Show(
                            "Password is required!",
                            "Execute",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Asterisk);
                        return;
                    }
                }

                // Save stays enabled while the form is in edit mode, so this asks before running
                // with the records stored earlier instead of the values on screen.
                if (this.saveToolStripButton.Enabled)
                {
                    if (MessageBox.Show(
                    "Do you want to execute without saving and execute by old saved data?",
                    "Execute",
                    MessageBoxButtons.YesNo,
                    MessageBoxIcon.Question) != DialogResult.Yes)
                    {
                        return;
                    }
                }

                // In wizard mode the selection captured when leaving step 0 is applied again by PC
                // name. The rows executed are the ones picked on the first page, whatever the grid
                // selection has become since.
                if (clsGlobal.wizardMode)
                {
                    this.setAllSelectedPC();
                }
                
                string PCNames = string.Empty;
                for (int i = 0; i < this.pcListDataGridView.Rows.Count; i++)
                {
                    if (this.pcListDataGridView.Rows[i].Selected)
                    {
                        PCNames = PCNames + "," + clsGlobal.oTs(this.pcListDataGridView.Rows[i].Cells["PC name"].Value);
                    }
                }

                // Each name was added with a leading comma, so the first character is dropped. For
                // example, ",PC1,PC2" becomes "PC1,PC2".
                if (PCNames.Length > 0)
                {
                    PCNames = PCNames.Substring(1);
                }

                if (MessageBox.Show(
                    "Are you sure you want to execute remote update on:"+Environment.NewLine + PCNames,
                    "Execute",
                    MessageBoxButtons.YesNo,
                    MessageBoxIcon.Question)
                    != DialogResult.Yes)
                {
                    return;
                }

                // Moves the wizard from step 5 to the progress view before the runs start. Step 5
                // always passes validation.
                if (clsGlobal.wizardMode)
                {
                    this.wizNext();
                }

                bool haveError = false;
                bool isStarted = false;
                for (int i = 0; i < this.pcListDataGridView.Rows.Count; i++)
                {
                    if (this.pcListDataGridView.Rows[i].Selected)
                    {
                        bool cancelFailed = false;
                        int oPcID = clsGlobal.oTi(this.pcListDataGridView.Rows[i].Cells["ID"].Value);
                        int statusID = clsGlobal.oTi(this.pcListDataGridView.Rows[i].Cells["StatusID"].Value);
                        if (statusID == Convert.ToInt32(clsGlobal.Status.Active) || statusID == Convert.ToInt32(clsGlobal.Status.ToDo))
                        {
                            clsGlobal.logErr(
                                "ERROR You try to execute when executing",
                                "Pc name=" + clsGlobal.oTs(this.pcListDataGridView.Rows[i].Cells["PC name"].Value));
                            MessageBox.Show(
                                "You try to execute when executing, save first then execute again. PC name=" + clsGlobal.oTs(this.pcListDataGridView.Rows[i].Cells["PC name"].Value),
                                "Execute",
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Asterisk);
                            cancelFailed = true;
                        }
                        if (statusID == 0)
                        {
                            clsGlobal.logErr(
                                "ERROR You try to execute before save",
                                "Pc name=" + clsGlobal.oTs(this.pcListDataGridView.Rows[i].Cells["PC name"].Value));
                            MessageBox.Show(
                                "You rry to execute before save, save first then execute again. PC name=" + clsGlobal.oTs(this.pcListDataGridView.Rows[i].Cells["PC name"].Value),
                                "Execute",
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Asterisk);
                            cancelFailed = true;
                        }

                        if (!cancelFailed)
                        {
                            bool b;
                            clsAdminQueue cAdmin = new clsAdminQueue();
                            // In detailed-rows mode each grid row stands for one AdminID record,
                            // so that ID is passed to run exactly that record. Otherwise only the
                            // PC ID is given.
                            if (clsGlobal.showAllRows)
                            {
                                int adminID = clsGlobal.oTi(this.pcListDataGridView.Rows[i].Cells["AdminID"].Value);
                                b = cAdmin.executeRemoteUpdate(oPcID, adminID);
                            }
                            else
                            {
                                b = cAdmin.executeRemoteUpdate(oPcID);
                            }

                            if (!b)
                            {
                                haveError = true;
                                clsGlobal.logErr(
                                    "ERROR Execute failed",
                                    "Pc name=" + clsGlobal.oTs(this.pcListDataGridView.Rows[i].Cells["PC name"].Value));
                            }
                            else
                            {
                                isStarted = true;
                            }
                        }
                        else
                        {
                            haveError = true;
                        }
                    }
                }

                // If at least one PC started, the Stop button returns to its "Stop execution"
                // state. The LockOnStartup parameter is then written with this machine's name and
                // value "1", and the grid refresh starts the 30-second timer.
                if (isStarted)
                {
                    this.cancelToolStripButton.Text = "Stop execution";
                    this.canceled = true;
                    clsParam cParam = new clsParam();
                    cParam.init(Convert.ToInt32(clsGlobal.Param.LockOnStartup));
                    cParam.descr = clsGlobal.getMyName();
                    cParam.value = "1";
                    cParam.update();
                    this.refreshPcList();
                    this.mainTimer.Enabled = true;
                    if (haveError)
                    {
                        MessageBox.Show(
                            "Execute started - some Pc's failed to start",
                            "Execute",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Asterisk);
                    }
                    else
                    {
                        MessageBox.Show("Execute started", "Execute", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    }
                }
                else if (!this.isCheckedItems())
                {
                    MessageBox.Show(
                        "No pc's where selected!",
                        "Execute",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Asterisk);
                }
                else
                {
                    MessageBox.Show(
                            "All Pc's failed to execute",
                            "Execute",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Asterisk);
                }
            }
            catch (Exception ex)
            {
                clsGlobal.logErr("ERROR ExecuteToolStripButton", ex.Message);
                MessageBox.Show(
                    ex.Message,
                    "Execute",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Error);
            }
        }

        private void EditToolStripButton_Click(object sender, EventArgs e)
        {
            // Unchecking the detailed-rows box runs showAllRowsCheckBox_CheckedChanged, which
            // reloads the grid in normal mode before the fields are unlocked.
            if (this.showAllRowsCheckBox.Checked)
            {
                this.showAllRowsCheckBox.Checked = false;
            }

            this.enableForm(true);
        }

        /// <summary>
        /// Turns the four input groups and Save on or off together, with Edit always the opposite
        /// of Save. Refresh stays enabled either way. Locking also resets the Stop/Restart toggle
        /// to its stop state.
        /// </summary>
        private void enableForm(bool oEnabled)
        {
            this.FTPgroupBox.Enabled = oEnabled;
            this.applicationGroupBox.Enabled = oEnabled;
            this.setUpParamsGroupBox.Enabled = oEnabled;
            this.winLoginGroupBox.Enabled = oEnabled;

            this.saveToolStripButton.Enabled = oEnabled;
            this.EditToolStripButton.Enabled = !oEnabled;
            this.refreshToolStripButton.Enabled = true;
            if (!oEnabled)
            {
                this.cancelToolStripButton.Text = "Stop execution";
                this.canceled = true;
            }
        }

        private void loadDataToolStripMenuItem_Click(object sender, EventArgs e)
        {
            this.loadRowData(true);
        }

        /// <summary>
        /// Loads the stored data of the grid's current row into the fields. The current row is the
        /// row that holds the current cell, which can differ from the selected rows. With withMsg
        /// false every outcome is silent.
        /// </summary>
        private void loadRowData(bool withMsg)
        {
            if (this.pcListDataGridView.CurrentRow == null)
            {
                if (withMsg)
                {
                    MessageBox.Show(
                        "No pc was selected!",
                        "Load data",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Error);
                }

                return;
            }

            clsAdminQueue oCAdmin = new clsAdminQueue();
            bool br = oCAdmin.loadData(
                        clsGlobal.oTi(this.pcListDataGridView.CurrentRow.Cells["ID"].Value),
                        this);
            if (!br)
            {
                if (withMsg)
                {
                    MessageBox.Show(
                        "Data was not found or failed to load!",
                        "Load data",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Error);
                }
            }
            else if (withMsg)
            {
                MessageBox.Show(
                    "Data Loaded successfully",
                    "Load data",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Asterisk);
            }
        }

        /// <summary>
        /// Pauses the timer for the reload and then enables it again. Enabling it restarts the
        /// 30-second interval, so the next automatic refresh comes a full interval after this one.
        /// The timer is enabled afterwards even if it was off before.
        /// </summary>
        private void refreshPcList()
        {
            this.mainTimer.Enabled = false;
            try
            {
                this.refreshList(true);
            }
            catch (Exception ex)
            {
                clsGlobal.logErr("ERROR refreshPcList", ex.Message);
            }

            this.mainTimer.Enabled = true;
        }

        private void mainTimer_Tick(object sender, EventArgs e)
        {
            this.refreshPcList();
        }

        private void refreshToolStripButton_Click(object sender, EventArgs e)
        {
            this.refreshPcList();
            this.mainTimer.Enabled = true;
        }

        /// <summary>
        /// Sends a cancel request for each selected PC, passing the current toggle state. When all
        /// requests succeed the toggle flips. For example, with canceled true the call gets true,
        /// then canceled becomes false and the button reads "Restart execution"; the next click
        /// sends false and sets it back to "Stop execution".
        /// </summary>
        private void cancelToolStripButton_Click(object sender, EventArgs e)
        {
            try
            {
                if (MessageBox.Show(
                    "Are you sure you want to cancel remote update operation on all selected pc's?",
                    "Cancel",
                    MessageBoxButtons.YesNo,
                    MessageBoxIcon.Question)
                    != DialogResult.Yes)
                    {
                        return;
                    }

                bool haveError = false;
                for (int i = 0; i < this.pcListDataGridView.Rows.Count; i++)
                {
                    if (this.pcListDataGridView.Rows[i].Selected)
                    {
                        int oPcID = clsGlobal.oTi(this.pcListDataGridView.Rows[i].Cells["ID"].Value);
                        bool b;
                        clsAdminQueue cAdmin = new clsAdminQueue();
                        // As in Execute, detailed-rows mode targets the single AdminID record of
                        // each row.
                        if (clsGlobal.showAllRows)
                        {
                            int adminID = clsGlobal.oTi(this.pcListDataGridView.Rows[i].Cells["AdminID"].Value);
                            b = cAdmin.cancelRemoteUpdate(oPcID, this.canceled, adminID);
                        }
                        else
                        {
                            b = cAdmin.cancelRemoteUpdate(oPcID, this.canceled);    
                        }
                        
                        if (!b)
                        {
                            haveError = true;
                            clsGlobal.logErr(
                                "ERROR Cancel failed",
                                "Pc name=" + clsGlobal.oTs(this.pcListDataGridView.Rows[i].Cells["PC name"].Value));
                        }
                    }
                }

                if (haveError)
                {
                    MessageBox.Show(
                        "Some pc's saved with error",
                        this.cancelToolStripButton.Text,
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Error);
                }
                else if (this.isCheckedItems())
                {
                    MessageBox.Show(
                        "Saved successfully",
                        this.cancelToolStripButton.Text,
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Asterisk);

                    this.canceled = !this.canceled;
                    if (!this.canceled)
                    {
                        this.cancelToolStripButton.Text = "Restart execution";
                    }
                    else
                    {
                        this.cancelToolStripButton.Text = "Stop execution";
                    }
                }
                else
                {
                    MessageBox.Show(
                        "No pc's where selected in the list!",
                        this.cancelToolStripButton.Text,
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Asterisk);
                }
            }
            catch (Exception ex)
            {
                clsGlobal.logErr("ERROR cancelToolStripButton", ex.Message);
                MessageBox.Show(
                    ex.Message,
                    "Cancel",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// Loads the current row's stored data into the fields on every selection change, except
        /// during form load. The result of the load is not checked.
        /// </summary>
        private void pcListDataGridView_SelectionChanged(object sender, EventArgs e)
        {
            if (!clsGlobal.isLoading)
            {
                if (this.pcListDataGridView.CurrentRow == null)
                {
                    return;
                }

                clsAdminQueue cAdmin = new clsAdminQueue();
                cAdmin.loadData(
                        clsGlobal.oTi(this.pcListDataGridView.CurrentRow.Cells["ID"].Value),
                        this);
            }
        }

        private void pcListDataGridView_CellDoubleClick(object sender, System.Windows.Forms.DataGridViewCellEventArgs e)
        {
            // A click on a header arrives with index -1, and those clicks are ignored.
            if (e.RowIndex < 0 || e.ColumnIndex < 0)
            {
                return;
            }

            string cellText = this.pcListDataGridView.Rows[e.RowIndex].Cells[e.ColumnIndex].Value.ToString();
            if (cellText.Length > 0)
            {
                // The cell text is written to tmpCellLog.txt in the application folder, replacing
                // earlier contents, and the file is opened in Notepad so long values such as log
                // text can be read in full.
                string fileName = string.Empty;
                fileName = "tmpCellLog.txt";
                this.logFile(fileName, cellText);

                if (File.Exists(clsGlobal.appPath + "\\" + fileName))
                {
                    // Quoted, so that Mono keeps the backslash of the path in the argument.
                    Process.Start("notepad.exe", "\"" + clsGlobal.appPath + "\\" + fileName + "\"");
                }
            }
        }

        /// <summary>
        /// Creates or overwrites the named file in clsGlobal.appPath and writes strMain as a single
        /// line. Any I/O error is logged and not passed on.
        /// </summary>
        public void logFile(string logfileName, string strMain)
        {
            try
            {
                using (StreamWriter sw = new StreamWriter(clsGlobal.appPath + @"\" + logfileName))
                {
                    sw.WriteLine(strMain);
                }
            }
            catch (Exception resEx)
            {
                clsGlobal.logErr("ERROR logFile", resEx.Message);
            }
        }

        private void showExeStausCheckBox_CheckedChanged(object sender, EventArgs e)
        {
            // inRefresh stops this handler and the detailed-rows handler from running each other
            // when one unchecks the other's box. For example, checking this box while detailed
            // rows are on clears that mode; its handler then sees inRefresh, returns at once, and
            // only one grid reload happens.
            if (clsGlobal.inRefresh)
            {
                return;
            }

            try
            {
                clsGlobal.inRefresh = true;
                clsGlobal.showCustomColumn = this.showExeStausCheckBox.Checked;
                // Showing the app status column and showing detailed rows exclude each other.
                if (clsGlobal.showCustomColumn)
                {
                    clsGlobal.showAllRows = false;
                    this.showAllRowsCheckBox.Checked = false;
                }
                this.createAndRefresh();
            }
            catch (Exception)
            {
            }

            // Exceptions above are swallowed, so the flag is always cleared at this point and
            // later clicks still work.
            clsGlobal.inRefresh = false;
        }

        /// <summary>
        /// Validates the FTP fields, then runs clsGlobal.ftpFile with this form. inFtp keeps a
        /// second click from starting another run while one is going on, and it is cleared both
        /// when the call returns and when it throws.
        /// </summary>
        private void cmdTest_Click(object sender, EventArgs e)
        {
            bool br = this.isFtpValid();
            if (!br)
            {
                return;
            }

            if (clsGlobal.inFtp)
            {
                return;
            }

            try
            {
                // Clears any earlier Cancel request, so a leftover flag from a previous run does
                // not stop the new one.
                clsGlobal.cancelFtp = false;
                clsGlobal.inFtp = true;
                clsGlobal.ftpFile(this);
                clsGlobal.inFtp = false;
            }
            catch (Exception)
            {
                clsGlobal.inFtp = false;
            }
        }

        private void cmdIE_Click(object sender, EventArgs e)
        {
            clsGlobal.openIEftp(this);
        }

        /// <summary>
        /// Only sets the shared cancelFtp flag. Stopping is left to the FTP code that reads it.
        /// </summary>
        private void cmdCancelFtp_Click(object sender, EventArgs e)
        {
            clsGlobal.cancelFtp = true;
        }

        /// <summary>
        /// Double-clicking the form background shows or hides the "Log last lines" label and its
        /// box together.
        /// </summary>
        private void frmMain_DoubleClick(object sender, EventArgs e)
        {
            this.lastLinesLbl.Visible = !this.lastLinesLbl.Visible;
            this.logLastLinesMaskedTextBox.Visible = !this.logLastLinesMaskedTextBox.Visible;
        }

        private void pcListDataGridView_DoubleClick(object sender, EventArgs e)
        {
            
        }

        /// <summary>
        /// Switches the grid to one row per admin record. Turning it on turns off the status column
        /// and locks the fields, then the grid is reloaded at the same row position.
        /// </summary>
        private void showAllRowsCheckBox_CheckedChanged(object sender, EventArgs e)
        {
            if (clsGlobal.inRefresh)
            {
                return;
            }

            try
            {
                clsGlobal.inRefresh = true;
                clsGlobal.showAllRows = this.showAllRowsCheckBox.Checked;
                if (clsGlobal.showAllRows)
                {
                    clsGlobal.showCustomColumn = false;
                    this.showExeStausCheckBox.Checked = false;
                    this.enableForm(false);
                }

                this.createAndRefresh();
            }
            catch (Exception)
            {
            }

            clsGlobal.inRefresh = false;
        }

        private void nextToolStripButton_Click(object sender, EventArgs e)
        {
            this.wizNext();
        }

        /// <summary>
        /// Moves the wizard one page forward. It does nothing on the last page (6) or when the
        /// current page fails isValidWiz. For example, from the mode page (-1) validation passes by
        /// default and the step becomes 0; wizardOrAll then runs, and if all-form mode was chosen
        /// the wizard ends there without showing step 0.
        /// </summary>
        private void wizNext()
        {
            if (clsGlobal.wizardStep == 6)
            {
                return;   
            }

            bool br = this.isValidWiz(clsGlobal.wizardStep);
            if (!br)
            {
                return;
            }

            clsGlobal.wizardStep = clsGlobal.wizardStep + 1;
            if (clsGlobal.wizardStep == 0)
            {
                this.wizardOrAll();
                if (!clsGlobal.wizardMode)
                {
                    return;
                }
            }

            // Entering step 1 saves the PCs chosen on step 0. Later pages and Execute rely on that
            // saved list and not on the live grid selection.
            if (clsGlobal.wizardStep == 1)
            {
                this.getAllSelectedPC();
            }

            this.wizardStep(clsGlobal.wizardStep);
        }

        /// <summary>
        /// Rebuilds clsGlobal.pcSelectedListCol from the selected rows, keyed by the "PC name" cell
        /// with the row ID as the value.
        /// </summary>
        private void getAllSelectedPC()
        {
            clsGlobal.pcSelectedListCol.Clear();
            for (int i = 0; i < this.pcListDataGridView.Rows.Count; i++)
            {
                if (this.pcListDataGridView.Rows[i].Selected)
                {
                    clsGlobal.pcSelectedListCol.Add(
                        clsGlobal.oTs(this.pcListDataGridView.Rows[i].Cells["PC name"].Value),
                        clsGlobal.oTi(this.pcListDataGridView.Rows[i].Cells["ID"].Value));
                }
            }
        }

        /// <summary>
        /// Clears the whole grid selection, then selects each row whose PC name is in the saved
        /// list. Matching is by name, so it still works after the grid has been reloaded in a
        /// different order.
        /// </summary>
        private void setAllSelectedPC()
        {
            for (int i = 0; i < this.pcListDataGridView.Rows.Count; i++)
            {
                this.pcListDataGridView.Rows[i].Selected = false;
            }
            for (int i = 0; i < this.pcListDataGridView.Rows.Count; i++)
            {
                if (clsGlobal.pcSelectedListCol.ContainsKey(
                    clsGlobal.oTs(this.pcListDataGridView.Rows[i].Cells["PC name"].Value)))
                {
                    this.pcListDataGridView.Rows[i].Selected = true;
                }
            }
        }

        /// <summary>
        /// Validates only the page being left. Step 0 needs a selected PC, 1 the FTP fields, 2
        /// "/prm" in the setup arguments, 3 the application name and arguments, and 4 the login
        /// fields only when restart is enabled. Any other step, such as -1, 5 or 6, passes.
        /// </summary>
        private bool isValidWiz(int oPos)
        {
            bool br = false;
            switch (oPos)
            {
                case 0:
                    br = this.isPcListValid();
                    break;
                case 1:
                    br = this.isFtpValid();
                    break;
                case 2:
                    br = this.checkFielsValid(this.setupFileArgumentsMaskedTextBox, "/prm");
                    break;
                case 3:
                    br = this.checkFielsValid(this.appNameMaskedTextBox, ".exe");
                    if (br)
                    {
                        br = this.checkFielsValid(this.appArgumetsMaskedTextBox, string.Empty);
                    }

                    break;
                case 4:
                    if (this.enableRestartCheckBox.Checked)
                    {
                        br = this.checkFielsValid(this.winUserNameMaskedTextBox, string.Empty);    
                        if (br)
                        {
                            br = this.checkFielsValid(this.winPassMaskedTextBox, string.Empty);
                        }
                    }
                    else
                    {
                        br = true;
                    }

                    break;
                default:
                    br = true;
                    break;
            }

            return br;
        }

        private void prevToolStripButton_Click(object sender, EventArgs e)
        {
            // Back stops at step 0, so the mode choice page cannot be reached again this way.
            if (clsGlobal.wizardStep == 0)
            {
                return;
            }

            // Leaving the progress view turns detailed rows off, so the earlier pages work with
            // one row per PC.
            if (clsGlobal.wizardStep == 6)
            {
                if (this.showAllRowsCheckBox.Checked)
                {
                    this.showAllRowsCheckBox.Checked = false;
                }
            }

            clsGlobal.wizardStep = clsGlobal.wizardStep - 1;
            this.wizardStep(clsGlobal.wizardStep);
            // wizardStep(0) reloads the grid, which can clear the selection, so the PCs saved when
            // step 0 was left are selected again.
            if (clsGlobal.wizardStep == 0)
            {
                this.setAllSelectedPC();
            }
        }

        private void wizardRadioButton_CheckedChanged(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// Applies the chosen mode. Wizard mode shows the description and page panels; all-form
        /// mode hides them and restores every group box. In both modes the PC list box is moved to
        /// the top left and enlarged to 467 by 224.
        /// </summary>
        private void wizardOrAll()
        {
            if (this.wizardRadioButton.Checked)
            {
                clsGlobal.wizardMode = true;
                this.UpPanel.Visible = clsGlobal.wizardMode;
                this.DownPanel.Visible = clsGlobal.wizardMode;
            }
            else
            {
                clsGlobal.wizardMode = false;
                this.UpPanel.Visible = clsGlobal.wizardMode;
                this.DownPanel.Visible = clsGlobal.wizardMode;
                this.returnToAllFormMode();
            }

            System.Drawing.Point p = new System.Drawing.Point(13, 12);
            this.PCListGroupBox.Location = p;
            this.PCListGroupBox.Width = 467;
            this.PCListGroupBox.Height = 224;
        }

        private void AllFormRadioButton_CheckedChanged(object sender, EventArgs e)
        {
        }

        private void mainToolStrip_DoubleClick(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// Shows the grid's row count in the label, which is the number the Execute password begins
        /// with. It then loops with Application.DoEvents, so the form still redraws and reacts,
        /// until clsGlobal.DateDiff of now against the start time plus two seconds is above 2, and
        /// finally clears the label.
        /// </summary>
        private void execPassMaskedTextBox_DoubleClick(object sender, EventArgs e)
        {
            DateTime t = DateTime.Now;
            this.showPassLabel.Text = clsGlobal.oTs(this.pcListDataGridView.Rows.Count);
            this.showPassLabel.Refresh();
            while (clsGlobal.DateDiff(DateTime.Now, t.AddSeconds(2)) <= 2)
            {
                Application.DoEvents();
            }

            this.showPassLabel.Text = string.Empty;
        }
    }
}
