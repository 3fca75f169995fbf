/*
 * Drives the admin program's main form by calling its event handlers and private fields through
 * the TestSupport helpers, and checks both the controls and the rows left in the shared database.
 * Each test seeds PC rows named ADMTEST... with AdminQueue rows, opens a form and answers message
 * boxes through a Boxes timer. TearDown disposes all open forms and deletes those rows, and SetUp
 * resets the static clsGlobal state that one form would otherwise hand to the next. The one-time
 * setup puts the host-program stubs first on PATH and saves Param row 11, which Execute
 * overwrites, so the one-time teardown can put it back and stop the FTP server if one was started.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using NUnit.Framework;
using ixteNia;
using static secMng.Tests.TestSupport;

namespace secMng.Tests
{
    /// <summary>
    /// 003 ixteNia, the admin GUI: jobs A1-A10 through frmMain as its buttons, menu and grid call
    /// its handlers, against the SQL Server stand-in (PCs named 'ADMTEST...'), an FTP server on
    /// 127.0.0.1:2123 (pyftpdlib) and the host-program stand-ins (stubs/hostprograms on PATH).
    /// </summary>
    public class AdminTests
    {
        /// <summary>
        /// One constant serves both the pyftpdlib command line and the form's FTP fields, so the
        /// two always agree.
        /// </summary>
        const int FtpPort = 2123;
        /// <summary>
        /// The host-program stubs are pointed here through HOSTPROGRAMS_LOG. SetUp deletes the
        /// file, so HostRequests sees only the current test's requests.
        /// </summary>
        static readonly string HostLog = Path.Combine(Dir, "hostprograms.log");
        static readonly string FtpRoot = Path.Combine(Path.GetTempPath(), "admtest_ftp");
        Process ftpServer;
        /// <summary>
        /// Descr and Value of Param row 11 as found before any test, or null when that row did not
        /// exist.
        /// </summary>
        object[] param11;

        [OneTimeSetUp]
        public void HostProgramsOnPath()
        {
            // Three levels above Dir, then stubs/hostprograms. It is prepended with the Unix ':'
            // separator, so these programs are found before any others of the same name.
            string stubs = Path.GetFullPath(Path.Combine(Dir, "..", "..", "..", "stubs", "hostprograms"));
            Environment.SetEnvironmentVariable("PATH", stubs + ":" + Environment.GetEnvironmentVariable("PATH"));
            Environment.SetEnvironmentVariable("HOSTPROGRAMS_LOG", HostLog);
            // FirstOrDefault leaves null when there is no row 11, and teardown then only deletes
            // the row.
            param11 = Rows("select Descr, Value from Param where ID=11").Rows.Cast<DataRow>().Select(r => r.ItemArray).FirstOrDefault();
        }

        [OneTimeTearDown]
        public void RestoreParam11AndStopFtp()
        {
            // Delete and then insert, so the restore works whether or not a test created or
            // changed the row.
            Sql("delete from Param where ID=11");
            if (param11 != null) Sql("insert into Param (ID, Descr, Value) values (11, @p0, @p1)", param11[0], param11[1]);
            // The FTP server started by FtpServer stays up across the fixture's tests and is
            // stopped only here.
            if (ftpServer != null && !ftpServer.HasExited) ftpServer.Kill();
        }

        [SetUp]
        public void ResetState()
        {
            // These clsGlobal fields are static and outlive each form. Without this reset, a
            // wizard step, the all-rows view or a selection from one test would carry into the
            // next test's Open.
            clsGlobal.wizardStep = -1;
            clsGlobal.wizardMode = false;
            clsGlobal.showAllRows = false;
            clsGlobal.showCustomColumn = false;
            clsGlobal.inRefresh = false;
            clsGlobal.pcSelectedListCol.Clear();
            File.Delete(HostLog);
        }

        [TearDown]
        public void RemoveTestRows()
        {
            // ToList takes a copy first, because disposing a form takes it out of OpenForms while
            // the loop runs.
            foreach (Form f in Application.OpenForms.Cast<Form>().ToList()) f.Dispose();
            // Removes the rows keyed by a test PC's ID and also the status rows stored with PcID =
            // -(ID + 1000000), as A7 adds. The second condition recovers the ID: a PcID of
            // -1000042 gives 42.
            Sql("delete from AdminQueue where PcID in (select ID from PC where PC_Name like 'ADMTEST%') "
                + "or -PcID - 1000000 in (select ID from PC where PC_Name like 'ADMTEST%')");
            Sql("delete from PC where PC_Name like 'ADMTEST%'");
        }

        /// <summary>One queue row, not requested; more columns as name/value pairs.</summary>
        static int AddRow(int pcID, int execOrder, int actionID, int statusID, params object[] more)
        {
            // RequesterID 0 and RetryCount 2 are the defaults, and the name/value pairs in more
            // follow them. The returned value is used later as the row's ID (see install in A7).
            object[] row = { "PcID", pcID, "ExecOrder", execOrder, "ActionID", actionID, "StatusID", statusID, "RequesterID", 0, "RetryCount", 2 };
            return Insert("AdminQueue", row.Concat(more).ToArray());
        }

        static frmMain Open()
        {
            // DoEvents lets the Load handler and the first grid fill run before a test reads the
            // controls.
            var form = new frmMain();
            form.Show();
            Application.DoEvents();
            return form;
        }

        static T Ctl<T>(frmMain form, string name) { return (T)Field(form, name); }

        static DataGridView Grid(frmMain form) { return Ctl<DataGridView>(form, "pcListDataGridView"); }

        static DataGridViewRow Row(frmMain form, string pcName, int nth = 0)
        {
            // Rows are matched on the "PC name" cell, and nth picks among several rows of one PC,
            // as in the all-rows view (A6, A7). ElementAt throws when there are fewer rows than
            // that.
            return Grid(form).Rows.Cast<DataGridViewRow>().Where(r => (r.Cells["PC name"].Value as string) == pcName).ElementAt(nth);
        }

        static void Choose(frmMain form, params string[] pcNames)
        {
            // The selection is cleared first so that it holds exactly the given names, and
            // Choose(form) with no names leaves nothing selected.
            Grid(form).ClearSelection();
            foreach (string name in pcNames) Row(form, name).Selected = true;
        }

        /// <summary>
        /// Invokes the named handler as if its control had raised it, with the form as sender.
        /// </summary>
        static void Click(frmMain form, string handler) { Call(form, handler, form, EventArgs.Empty); }

        /// <summary>"All form" chosen on the first wizard page, then Next.</summary>
        static void AllFormMode(frmMain form)
        {
            // The mode is read when Next is handled, so the radio button must be checked before
            // the click.
            Ctl<RadioButton>(form, "AllFormRadioButton").Checked = true;
            Click(form, "nextToolStripButton_Click");
        }

        /// <summary>A mouse click on a field, as the window system hands it to the control.</summary>
        static MaskedTextBox ClickField(frmMain form, string name)
        {
            var field = Ctl<MaskedTextBox>(form, name);
            // The raw button messages go through the field's own WndProc, so the control handles a
            // real click, including taking focus. A wParam of 1 marks the left button as down.
            Call(field, "WndProc", Message.Create(field.Handle, 0x201, (IntPtr)1, IntPtr.Zero));   // WM_LBUTTONDOWN
            Call(field, "WndProc", Message.Create(field.Handle, 0x202, IntPtr.Zero, IntPtr.Zero));  // WM_LBUTTONUP
            return field;
        }

        static string HostRequests() { return File.Exists(HostLog) ? File.ReadAllText(HostLog) : ""; }

        /// <summary>
        /// Answers the message boxes that the code shows (under Mono each is a Form in
        /// Application.OpenForms) from a form timer, which their modal loop runs, and keeps their texts.
        /// </summary>
        sealed class Boxes : IDisposable
        {
            /// <summary>
            /// Texts are kept in the order the boxes appeared, which the tests compare as arrays.
            /// </summary>
            public readonly List<string> Texts = new List<string>();
            /// <summary>
            /// A box stays in OpenForms until its modal loop notices the DialogResult, so a later
            /// tick may meet it again; the set makes sure each box is counted and answered once.
            /// </summary>
            readonly HashSet<Form> seen = new HashSet<Form>();
            /// <summary>
            /// This is a Windows Forms timer, so its Tick runs on the UI thread, and also inside
            /// the modal loop of a box the code under test has shown.
            /// </summary>
            readonly Timer timer = new Timer { Interval = 50 };

            public Boxes(DialogResult answer = DialogResult.Yes)
            {
                timer.Tick += (s, e) =>
                {
                    // Boxes are recognised by the type name MessageBoxForm, and their text is read
                    // from the private field msgbox_text.
                    foreach (Form box in Application.OpenForms.Cast<Form>().Where(f => f.GetType().Name == "MessageBoxForm").ToList())
                    {
                        if (!seen.Add(box)) continue;
                        Texts.Add((string)box.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(box));
                        // Setting DialogResult ends the box's modal loop and becomes its answer.
                        // The default Yes lets confirmation prompts go ahead.
                        box.DialogResult = answer;
                    }
                };
                timer.Start();
            }

            /// <summary>
            /// After Dispose the timer no longer ticks, so boxes shown later are not answered.
            /// </summary>
            public void Dispose() { timer.Dispose(); }
        }

        [Test]
        public void A1_StartShowsPcGridWithStatusColoursAndRefusesSecondInstance()
        {
            AddRow(AddPc("ADMTEST-A"), 1, 1, 5);
            AddRow(AddPc("ADMTEST-B"), 1, 1, 2);
            using (var form = Open())
            {
                Assert.AreEqual("Please select working mode", Ctl<Label>(form, "descLabel").Text);
                Assert.IsTrue(Ctl<GroupBox>(form, "wizardGroupBox").Visible);
                Assert.AreEqual("Failed", Row(form, "ADMTEST-A").Cells["Status"].Value);
                Assert.AreEqual(Color.Red, Row(form, "ADMTEST-A").Cells["Status"].Style.BackColor);
                Assert.AreEqual("ToDo", Row(form, "ADMTEST-B").Cells["Status"].Value);
                Assert.AreEqual(Color.Orange, Row(form, "ADMTEST-B").Cells["Status"].Style.BackColor);
            }

            // A first instance runs as its users start it; a second one closes in its Load.
            int logged = Log("remoteUpdtManagerLog").Length;
            Process first = Start("mono", "ixteNia.exe");
            try
            {
                // Waits until the process's /proc cmdline names ixteNia.exe, so the first instance
                // is running before the second form loads.
                Assert.IsTrue(WaitFor(() => File.ReadAllText("/proc/" + first.Id + "/cmdline").Contains("ixteNia.exe"), 10));
                using (var second = new frmMain())
                {
                    second.Show();
                    Application.DoEvents();
                    Assert.IsFalse(second.Visible);
                }
                StringAssert.Contains("The application is already running ixteNia", Log("remoteUpdtManagerLog").Substring(logged));
            }
            finally
            {
                // WaitForExit makes sure the process is gone before TearDown runs.
                first.Kill();
                first.WaitForExit();
            }
        }

        [Test]
        public void A2_WizardStepsNextAndBackWithValidationKeepingTheSelection()
        {
            AddPc("ADMTEST-A");
            AddPc("ADMTEST-B");
            using (var form = Open())
            using (var boxes = new Boxes())
            {
                Ctl<RadioButton>(form, "wizardRadioButton").Checked = true;
                var shown = new List<string>();
                // Each Next records the name of the first control in DownPanel, which is the group
                // that the new wizard step shows.
                Action next = () => { Click(form, "nextToolStripButton_Click"); shown.Add(Ctl<Panel>(form, "DownPanel").Controls[0].Name); };
                Choose(form, "ADMTEST-B");
                // The first Next leaves the mode page for the PC list, and the second moves to the
                // FTP step while keeping ADMTEST-B in pcSelectedListCol.
                next();
                next();
                Assert.IsTrue(clsGlobal.pcSelectedListCol.ContainsKey("ADMTEST-B"));

                // An empty or wrong setup name holds the wizard on the FTP step.
                form.SetupFileName = "";
                // An empty name and then a .msi name each raise "Missing value" and keep the
                // wizard at step 1. The field is left marked in Aqua.
                next();
                form.SetupFileName = "setup.msi";
                next();
                Assert.AreEqual(1, clsGlobal.wizardStep);
                Assert.AreEqual(new[] { "Missing value", "Missing value" }, boxes.Texts);
                Assert.AreEqual(Color.Aqua, Ctl<MaskedTextBox>(form, "setupNameMaskedTextBox").BackColor);

                form.SetupFileName = "setup.exe";
                form.FtpIP = "127.0.0.1";
                form.FtpPort = "21";
                form.SetupArguments = "/prm=1";
                form.AppNameToStart = "app.exe";
                form.AppArgumentsToStart = "/run";
                next();
                // The focused setup name went with its step; a field clicked on the new one takes the keyboard.
                Assert.IsTrue(ClickField(form, "setupFileArgumentsMaskedTextBox").Focused);
                // Four more steps lead through application, Windows login and execute password to
                // step 6, which shows the PC list again as execution progress.
                for (int i = 0; i < 4; i++) next();
                Assert.AreEqual(6, clsGlobal.wizardStep);
                Assert.AreEqual(new[] { "PCListGroupBox", "FTPgroupBox", "FTPgroupBox", "FTPgroupBox", "setUpParamsGroupBox", "applicationGroupBox",
                    "winLoginGroupBox", "executePasswordGroupBox", "PCListGroupBox" }, shown);
                Assert.AreEqual("Execution progress", Ctl<Label>(form, "descLabel").Text);
                Assert.AreEqual(Color.White, Ctl<MaskedTextBox>(form, "setupNameMaskedTextBox").BackColor);

                Grid(form).ClearSelection();
                // The grid selection was cleared before these six steps back to 0, so the
                // ADMTEST-B selection asserted below comes back from the wizard's own record.
                for (int i = 0; i < 6; i++) Click(form, "prevToolStripButton_Click");
                Assert.AreEqual(0, clsGlobal.wizardStep);
                StringAssert.StartsWith("Please select the pc", Ctl<Label>(form, "descLabel").Text);
                Assert.AreEqual(new[] { "ADMTEST-B" }, Grid(form).SelectedRows.Cast<DataGridViewRow>().Select(r => r.Cells["PC name"].Value).ToArray());
                // Going back raised no new boxes beyond the two validation messages.
                Assert.AreEqual(2, boxes.Texts.Count);
            }
        }

        [Test]
        public void A3_AllFormModeShowsEveryGroupAndTheToolStrip()
        {
            using (var form = Open())
            {
                AllFormMode(form);
                Assert.IsFalse(clsGlobal.wizardMode);
                Assert.IsFalse(Ctl<Panel>(form, "DownPanel").Visible);
                foreach (string box in new[] { "PCListGroupBox", "FTPgroupBox", "setUpParamsGroupBox", "applicationGroupBox",
                    "winLoginGroupBox", "executePasswordGroupBox", "PcListButtonsGroupBox" })
                    Assert.IsTrue(Ctl<GroupBox>(form, box).Visible, box);
                foreach (string button in new[] { "saveToolStripButton", "EditToolStripButton", "cancelToolStripButton", "ExecuteToolStripButton", "refreshToolStripButton" })
                    Assert.IsTrue(Ctl<ToolStripItem>(form, button).Available, button);
                Assert.IsFalse(Ctl<ToolStripItem>(form, "nextToolStripButton").Available);
                // In all-form mode the PC list group moves to the top-left position (13, 12).
                Assert.AreEqual(new Point(13, 12), Ctl<GroupBox>(form, "PCListGroupBox").Location);
            }
        }

        [Test]
        public void A4_SaveWritesFiveQueueRowsForEachSelectedPc()
        {
            // B is never chosen, so the check at the end shows that Save touches only the selected
            // PCs.
            int a = AddPc("ADMTEST-A"), b = AddPc("ADMTEST-B"), c = AddPc("ADMTEST-C");
            using (var form = Open())
            using (var boxes = new Boxes())
            {
                AllFormMode(form);
                Click(form, "EditToolStripButton_Click");
                Choose(form, "ADMTEST-A", "ADMTEST-C");
                form.SetupFileName = "setup.exe";
                form.FtpIP = "127.0.0.1";
                form.FtpPort = "2121";
                form.SetupArguments = "/prm=2";
                form.AppNameToStart = "app.exe";
                form.AppArgumentsToStart = "/run";
                Click(form, "saveToolStripButton_Click");
                // Saving again replaces the queue.
                Click(form, "EditToolStripButton_Click");
                Click(form, "saveToolStripButton_Click");
                Assert.AreEqual(new[] { "Saved successfully", "Saved successfully" }, boxes.Texts);
                Assert.IsFalse(Ctl<ToolStripItem>(form, "saveToolStripButton").Enabled);
            }
            foreach (int pc in new[] { a, c })
            {
                DataTable rows = Rows("select ExecOrder, ActionID, CmdText from AdminQueue where PcID=@p0 order by ExecOrder", pc);
                Assert.AreEqual(new object[] { 1, 2, 3, 4, 5 }, rows.Rows.Cast<DataRow>().Select(r => r[0]).ToArray());
                // Row 4 carries no CmdText, while rows 2 and 5 name the two install batch files.
                Assert.AreEqual(new object[] { "setup.exe", "InstallMngServiceSvc.bat", "app.exe", DBNull.Value, "InstallMngServiceUI.bat" },
                    rows.Rows.Cast<DataRow>().Select(r => r[2]).ToArray());
            }
            Assert.AreEqual(0, Rows("select ID from AdminQueue where PcID=@p0", b).Rows.Count);
        }

        [Test]
        public void A5_ExecuteNeedsRowCountPasswordStartsTheQueueAndRefusesRunningOrUnsavedPcs()
        {
            int a = AddPc("ADMTEST-A");
            // Five rows with status 1: ActionID 1 for order 1 and ActionID 2 for the rest.
            for (int order = 1; order <= 5; order++) AddRow(a, order, order == 1 ? 1 : 2, 1);
            // RetryCount is set to 0 so that the later check for 2 shows that Execute resets it.
            Sql("update AdminQueue set RetryCount=0 where PcID=@p0", a);   // as a failed run leaves them
            // C gets a row with status 3 and D gets none; these are the running case and the
            // never-saved case refused at the end.
            AddRow(AddPc("ADMTEST-C"), 1, 1, 3);
            AddPc("ADMTEST-D");
            using (var form = Open())
            using (var boxes = new Boxes())
            {
                AllFormMode(form);
                Choose(form, "ADMTEST-A");
                // The accepted password is the grid's row count followed by '!'. The grid holds at
                // least the three ADMTEST rows, so "1!" is refused.
                ClickField(form, "execPassMaskedTextBox").Text = "1!";
                Click(form, "ExecuteToolStripButton_Click");
                Assert.AreEqual(new[] { "Password is required!" }, boxes.Texts);
                // No row has a requester yet, so a refused password starts nothing.
                Assert.AreEqual(0, Rows("select ID from AdminQueue where PcID=@p0 and RequesterID<>0", a).Rows.Count);

                // After the message box, the clicked password field takes the keyboard again.
                boxes.Texts.Clear();
                Assert.IsTrue(ClickField(form, "execPassMaskedTextBox").Focused);
                // The row count plus '!' is accepted, for example "3!" for a three-row grid.
                Ctl<MaskedTextBox>(form, "execPassMaskedTextBox").Text = Grid(form).Rows.Count + "!";
                Click(form, "ExecuteToolStripButton_Click");
                Assert.AreEqual(new[] { "Are you sure you want to execute remote update on:" + Environment.NewLine + "ADMTEST-A", "Execute started" }, boxes.Texts);
                DataTable rows = Rows("select StatusID, RequesterID, RetryCount from AdminQueue where PcID=@p0", a);
                Assert.AreEqual(5, rows.Rows.Count);
                // All five rows must now be at status 2, requested by this machine's own PC ID,
                // with RetryCount back at 2.
                Assert.IsTrue(rows.Rows.Cast<DataRow>().All(r => (int)r[0] == 2 && (int)r[1] == clsGlobal.myPcID && (int)r[2] == 2));
                // Execute has written this machine's name and "1" into Param row 11, which is why
                // the one-time teardown restores that row.
                Assert.AreEqual(new object[] { Environment.MachineName, "1" }, Rows("select Descr, Value from Param where ID=11").Rows[0].ItemArray);
                Assert.AreEqual("ToDo", Row(form, "ADMTEST-A").Cells["Status"].Value);
                Assert.IsTrue(Ctl<Timer>(form, "mainTimer").Enabled);

                // A PC whose queue is running and one never saved are refused.
                boxes.Texts.Clear();
                Choose(form, "ADMTEST-C", "ADMTEST-D");
                Click(form, "ExecuteToolStripButton_Click");
                // Four boxes in all. The first is not checked, then come one for C (running) and
                // one for D (never saved), then the summary.
                Assert.AreEqual(4, boxes.Texts.Count);
                StringAssert.StartsWith("You try to execute when executing", boxes.Texts[1]);
                StringAssert.StartsWith("You rry to execute before save", boxes.Texts[2]);
                Assert.AreEqual("All Pc's failed to execute", boxes.Texts[3]);
            }
        }

        [Test]
        public void A6_StopAndRestartExecutionForPcsAndForOneQueueRow()
        {
            int a = AddPc("ADMTEST-A");
            // Three rows at status 4 with RequesterID 0, so the queue starts out not requested.
            for (int order = 1; order <= 3; order++) AddRow(a, order, order == 1 ? 1 : 2, 4);
            Func<object[]> requesters = () => Rows("select RequesterID from AdminQueue where PcID=@p0 order by ExecOrder", a).Rows.Cast<DataRow>().Select(r => r[0]).ToArray();
            using (var form = Open())
            using (var boxes = new Boxes())
            {
                object me = clsGlobal.myPcID;
                var button = Ctl<ToolStripItem>(form, "cancelToolStripButton");
                AllFormMode(form);
                Choose(form, "ADMTEST-A");
                Click(form, "cancelToolStripButton_Click");
                Assert.AreEqual("Restart execution", button.Text);

                // Execute puts "Stop execution" back, and the button then stops.
                Ctl<MaskedTextBox>(form, "execPassMaskedTextBox").Text = Grid(form).Rows.Count + "!";
                Click(form, "ExecuteToolStripButton_Click");
                Assert.AreEqual(new[] { me, me, me }, requesters());
                Assert.AreEqual("Stop execution", button.Text);
                Click(form, "cancelToolStripButton_Click");
                Assert.AreEqual(new object[] { 0, 0, 0 }, requesters());
                Assert.AreEqual("Restart execution", button.Text);

                Click(form, "cancelToolStripButton_Click");
                Assert.AreEqual(new[] { me, me, me }, requesters());
                Assert.AreEqual("Stop execution", button.Text);
                // Only these two kinds of text are counted, so the Execute confirmation and its
                // start message are not among the six.
                Assert.AreEqual(6, boxes.Texts.Count(t => t == "Saved successfully" || t.StartsWith("Are you sure you want to cancel")));

                // With every queue row shown, only the selected row stops.
                var detailed = Ctl<CheckBox>(form, "showAllRowsCheckBox");
                detailed.Checked = true;
                Choose(form);
                // Index 1 is A's second queue row in the detailed view (ExecOrder 2), and only its
                // requester becomes 0, giving me, 0, me.
                Row(form, "ADMTEST-A", 1).Selected = true;
                Click(form, "cancelToolStripButton_Click");
                Assert.AreEqual(new[] { me, 0, me }, requesters());

                // Turning that view off and on shows "Stop execution" again, which stops.
                detailed.Checked = false;
                detailed.Checked = true;
                Assert.AreEqual("Stop execution", button.Text);
                Choose(form);
                // Index 2 is the third row, so its requester also drops to 0.
                Row(form, "ADMTEST-A", 2).Selected = true;
                Click(form, "cancelToolStripButton_Click");
                Assert.AreEqual(new[] { me, 0, 0 }, requesters());
            }
        }

        [Test]
        public void A7_ViewsShowAppStatusAllRowsSelectAllAndRefresh()
        {
            int a = AddPc("ADMTEST-A");
            int install = AddRow(a, 1, 1, 2);
            AddRow(a, 3, 2, 2);
            AddPc("ADMTEST-B");
            AddPc("ADMTEST-C");
            // A status row at PcID -(a + 1000000), with ExecOrder 0 and ActionID -1. Its Info1
            // value 3.1 is shown as "V 3.1" in the App status column.
            AddRow(-(a + 1000000), 0, -1, 0, "Info1", "3.1");
            using (var form = Open())
            using (var session = new SqlConnection(Connect + ";Application Name=AccessControl;Workstation ID=ADMTEST-A"))
            {
                session.Open();
                AllFormMode(form);
                Ctl<CheckBox>(form, "showExeStausCheckBox").Checked = true;
                Assert.IsTrue(Grid(form).Columns["App status"].Visible);
                Assert.AreEqual("V 3.1", Row(form, "ADMTEST-A").Cells["App status"].Value);
                Assert.AreEqual(Color.Green, Row(form, "ADMTEST-A").Cells["App status"].Style.BackColor);
                Assert.AreEqual("X", Row(form, "ADMTEST-B").Cells["App status"].Value);

                Ctl<CheckBox>(form, "showAllRowsCheckBox").Checked = true;
                // Turning on the all-rows view unticks the app-status box.
                Assert.IsFalse(Ctl<CheckBox>(form, "showExeStausCheckBox").Checked);
                Assert.AreEqual(new object[] { "Install", "RunApp" }, new[] { 0, 1 }.Select(n => Row(form, "ADMTEST-A", n).Cells["Action"].Value).ToArray());

                Ctl<CheckBox>(form, "selectAllCheckBox").Checked = true;
                Assert.AreEqual(Grid(form).Rows.Count, Grid(form).SelectedRows.Count);
                Ctl<CheckBox>(form, "selectAllCheckBox").Checked = false;
                Assert.AreEqual(0, Grid(form).SelectedRows.Count);

                // Refresh updates the rows in place, also past PCs without queue rows (B, C).
                Sql("update AdminQueue set StatusID=4, ShortInfo='ok' where ID=@p0", install);
                Click(form, "refreshToolStripButton_Click");
                Assert.AreEqual("Done", Row(form, "ADMTEST-A").Cells["Status"].Value);
                Assert.AreEqual(Color.Green, Row(form, "ADMTEST-A").Cells["Status"].Style.BackColor);
                Assert.AreEqual("ok", Row(form, "ADMTEST-A").Cells["Info"].Value);
                // Refresh must not repeat rows for PCs without queue rows, so C appears exactly
                // once.
                Assert.AreEqual(1, Grid(form).Rows.Cast<DataGridViewRow>().Count(r => (string)r.Cells["PC name"].Value == "ADMTEST-C"));
            }
        }

        [Test]
        public void A8_LoadingAPcQueueFillsTheForm()
        {
            int a = AddPc("ADMTEST-A"), b = AddPc("ADMTEST-B");
            // SourcePort 2124 becomes the FTP port, ";log=40;" the log line count and ";passive;"
            // disables passive FTP. The ";lock;" in the order-4 row enables PC locking.
            AddRow(a, 1, 1, 4, "CmdText", "setupA.exe", "SourcePort", "2124", "Info1", ";passive;;log=40;");
            AddRow(a, 3, 2, 4, "CmdText", "appA.exe");
            AddRow(a, 4, 6, 4, "Info1", ";lock;");
            AddRow(b, 1, 1, 4, "CmdText", "setupB.exe");
            using (var form = Open())
            using (var boxes = new Boxes())
            {
                AllFormMode(form);
                // Making a cell current loads that PC's queue into the form. B has no SourcePort,
                // so the port shows "21".
                Grid(form).CurrentCell = Row(form, "ADMTEST-B").Cells["PC name"];
                Assert.AreEqual("setupB.exe", form.SetupFileName);
                Assert.AreEqual("21", form.FtpPort);

                Grid(form).CurrentCell = Row(form, "ADMTEST-A").Cells["PC name"];
                // This edit must be overwritten by "Load data", which takes A's values again.
                form.SetupFileName = "changed.exe";
                Call(form, "loadDataToolStripMenuItem_Click", form, EventArgs.Empty);
                Assert.AreEqual(new[] { "Data Loaded successfully" }, boxes.Texts);
                Assert.AreEqual(new object[] { "setupA.exe", "2124", "appA.exe", "40", true, true },
                    new object[] { form.SetupFileName, form.FtpPort, form.AppNameToStart, form.LogLastLinesNumber, form.DisableFtpPassive, form.EnableLockPc });
            }
        }

        /// <summary>pyftpdlib serving FtpRoot on 127.0.0.1:2123 (user admtest, password admpass).</summary>
        void FtpServer()
        {
            Directory.CreateDirectory(FtpRoot);
            if (ftpServer == null || ftpServer.HasExited)
            {
                // exec replaces the shell with python3, so the Process object being killed is the
                // server itself. Its output is discarded.
                ftpServer = Process.Start(new ProcessStartInfo("/bin/sh", "-c \"exec /usr/bin/python3 -m pyftpdlib -i 127.0.0.1 -p " + FtpPort
                    + " -u admtest -P admpass -d " + FtpRoot + " >/dev/null 2>&1\"") { UseShellExecute = false });
            }
            // Waits until the port accepts connections, for up to the 20 that WaitFor is given.
            Assert.IsTrue(WaitFor(() => Listening(FtpPort), 20));
        }

        static void FtpSite(frmMain form, string file, string password = "admpass")
        {
            form.FtpIP = "127.0.0.1";
            form.FtpPort = FtpPort.ToString();
            form.FtpUserName = "admtest";
            form.FtpPassword = password;
            form.SetupFileName = file;
        }

        [Test]
        public void A9_FtpTestDownloadShowsProgressCancelsResumesAndOpensTheSite()
        {
            FtpServer();
            // Seed 7 makes the 3,000,000 bytes the same on every run.
            var data = new byte[3000000];
            new Random(7).NextBytes(data);
            File.WriteAllBytes(Path.Combine(FtpRoot, "admtest.exe"), data);
            string target = Path.Combine(Dir, "ftpTest", "admtest.exe");
            Directory.CreateDirectory(Path.GetDirectoryName(target));
            // A 1000-byte prefix is already at the target, so the download starts from a partial
            // file.
            File.WriteAllBytes(target, data.Take(1000).ToArray());
            using (var form = Open())
            using (var boxes = new Boxes())
            using (var cancel = new Timer { Interval = 20 })
            {
                // A refused login leaves the partial file free for the next download.
                FtpSite(form, "admtest.exe", "wrong");
                // The wrong password gets a refused login, and the box with "(530)" is checked
                // below.
                Click(form, "cmdTest_Click");
                FtpSite(form, "admtest.exe");
                var progress = new List<string>();
                cancel.Tick += (s, e) =>
                {
                    progress.Add(form.LblProgress);
                    // The timer keeps running during the download. It cancels once the label shows
                    // the total with a nonzero received count, which is mid-transfer.
                    if (form.LblProgress.EndsWith("/3000000") && !form.LblProgress.StartsWith("0/")) Click(form, "cmdCancelFtp_Click");
                };
                cancel.Start();
                Click(form, "cmdTest_Click");
                cancel.Stop();
                long partial = new FileInfo(target).Length;
                // The cancelled download left a partial file, between 1 and 2,999,999 bytes long.
                Assert.That(partial, Is.InRange(1, data.Length - 1));
                Assert.That(progress, Has.Some.Matches<string>(p => p.EndsWith("/3000000")));

                int logged = Log("remoteUpdtManagerLog").Length;
                Click(form, "cmdTest_Click");
                // Three test clicks give two boxes: the 530 error and the final "Ftp OK".
                Assert.AreEqual(2, boxes.Texts.Count, "a cancelled download shows no Ftp OK");
                StringAssert.Contains("(530)", boxes.Texts[0]);
                Assert.AreEqual("Ftp OK", boxes.Texts[1]);
                Assert.AreEqual("3000000/3000000", form.LblProgress);
                CollectionAssert.AreEqual(data, File.ReadAllBytes(target));
                // The log names the partial file's size and a resume, so the last download
                // continued from the partial file rather than starting over.
                StringAssert.Contains("target file size=" + partial, Log("remoteUpdtManagerLog").Substring(logged));
                StringAssert.Contains("resume ftp", Log("remoteUpdtManagerLog").Substring(logged));

                Click(form, "cmdIE_Click");
                // The stub xdg-open writes its arguments to HostLog, for both the FTP site and the
                // local download folder.
                Assert.IsTrue(WaitFor(() => HostRequests().Contains("xdg-open ftp://127.0.0.1:" + FtpPort), 10), HostRequests());
                StringAssert.Contains("xdg-open " + Path.Combine(Dir, "ftpTest"), HostRequests());
            }
            File.Delete(target);
        }

        [Test]
        public void FtpSizeComesFromTheFifthFieldOfTheListingAndErrorsGiveMinusOneOrTwo()
        {
            FtpServer();
            File.WriteAllBytes(Path.Combine(FtpRoot, "size.exe"), new byte[12345]);
            string url = "ftp://127.0.0.1:" + FtpPort + "/";
            using (var form = new frmMain())
            {
                FtpSite(form, "size.exe");
                // Calls the two static size functions of clsGlobal with the form, the file's URL
                // and null.
                Func<string, string, long> size = (method, file) => (long)Call(typeof(clsGlobal), method, form, url + file, null);
                Assert.AreEqual(12345, size("getSourceFileSize2", "size.exe"));
                // A missing file gives -1 from both functions, and a refused login gives -2.
                Assert.AreEqual(-1, size("getSourceFileSize1", "missing.exe"));
                Assert.AreEqual(-1, size("getSourceFileSize2", "missing.exe"));
                FtpSite(form, "size.exe", "wrong");
                Assert.AreEqual(-2, size("getSourceFileSize1", "size.exe"));
                Assert.AreEqual(-2, size("getSourceFileSize2", "size.exe"));
            }
        }

        [Test]
        public void A10_DoubleClicksOpenTheCellTextToggleLogLinesAndShowTheRowCount()
        {
            AddPc("ADMTEST-A");
            using (var form = Open())
            {
                AllFormMode(form);
                DataGridViewRow row = Row(form, "ADMTEST-A");
                // Double-clicking a cell writes its text plus a newline to tmpCellLog.txt and then
                // requests notepad.exe with a path built with a backslash.
                Call(form, "pcListDataGridView_CellDoubleClick", form, new DataGridViewCellEventArgs(row.Cells["PC name"].ColumnIndex, row.Index));
                Assert.AreEqual("ADMTEST-A" + Environment.NewLine, File.ReadAllText(Path.Combine(Dir, "tmpCellLog.txt")));
                Assert.IsTrue(WaitFor(() => HostRequests().Contains("notepad.exe " + Dir + "\\tmpCellLog.txt"), 10), HostRequests());

                bool visible = Ctl<MaskedTextBox>(form, "logLastLinesMaskedTextBox").Visible;
                // A double click on the form switches the visibility of both the log-lines field
                // and its label.
                Click(form, "frmMain_DoubleClick");
                Assert.AreNotEqual(visible, Ctl<MaskedTextBox>(form, "logLastLinesMaskedTextBox").Visible);
                Assert.AreNotEqual(visible, Ctl<Label>(form, "lastLinesLbl").Visible);

                var shown = new List<string>();
                // The timer samples the label while the handler runs. It briefly shows the grid's
                // row count, the number part of the execute password, and is empty afterwards.
                using (var timer = new Timer { Interval = 100 })
                {
                    timer.Tick += (s, e) => shown.Add(Ctl<Label>(form, "showPassLabel").Text);
                    timer.Start();
                    Click(form, "execPassMaskedTextBox_DoubleClick");
                }
                Assert.Contains(Grid(form).Rows.Count.ToString(), shown);
                Assert.AreEqual("", Ctl<Label>(form, "showPassLabel").Text);
            }
            File.Delete(Path.Combine(Dir, "tmpCellLog.txt"));
        }

        [Test]
        public void QueueTextRulesAddSwitchesAndReadInfo1Entries()
        {
            var adm = new clsAdminQueue();
            Func<string, string, string> add = (s, part) => (string)Call(adm, "addStringIfmissing", s, part);
            // " /log" is appended unless already present. "/LOGFILE=a" is left as it is, so the
            // match ignores case and also accepts a longer switch.
            Assert.AreEqual("/dir=x /log", add("/dir=x", "/log"));
            Assert.AreEqual("/LOGFILE=a", add("/LOGFILE=a", "/log"));

            Func<string, string, bool> has = (name, info) => (bool)Call(adm, "paramInString", name, info);
            // The name must stand between two semicolons with the same case, so ";LOCK;" and
            // "lock;" do not count.
            Assert.IsTrue(has("lock", ";passive;;lock;"));
            Assert.IsFalse(has("lock", ";LOCK;"));
            Assert.IsFalse(has("lock", "lock;"));

            Func<string, object> value = info => Call(typeof(clsAdminQueue), "paramValueFromString", info, "log", 25);
            // The value after "log=" up to the next ';' is read, with spaces allowed, and 25 is
            // returned when the entry is absent. A non-number or a missing closing ';' throws,
            // which reflection wraps in TargetInvocationException.
            Assert.AreEqual(50, value(";passive;;log= 50;"));
            Assert.AreEqual(25, value(";passive;"));
            Assert.Throws<TargetInvocationException>(() => value(";log=x;"));
            Assert.Throws<TargetInvocationException>(() => value(";log=5"));

            // loadData catches the fault and reports false.
            int a = AddPc("ADMTEST-A");
            AddRow(a, 1, 1, 1, "CmdText", "setup.exe", "Info1", ";log=x;");
            // The same bad Info1 inside a queue row makes loadData return false instead of
            // throwing.
            using (var form = new frmMain()) Assert.IsFalse(adm.loadData(a, form));
        }

        [Test]
        public void GridNamesForActionsAndStatuses()
        {
            var pc = new clsPc();
            Func<int, int, object> action = (id, order) => Call(pc, "getActionName", id, order);
            // ActionID 2 is named by its ExecOrder: 2 gives InstallSvc, 3 gives RunApp and 5 gives
            // InstallSvcUI. ActionID -1, the status row, gives "".
            Assert.AreEqual(new object[] { "Install", "InstallSvc", "RunApp", "LockPc", "InstallSvcUI", "" },
                new[] { action(1, 1), action(2, 2), action(2, 3), action(6, 4), action(2, 5), action(-1, 0) });
            Assert.AreEqual(new object[] { "", "Idle", "ToDo", "Active", "Done", "Failed", "" },
                Enumerable.Range(0, 7).Select(id => Call(pc, "getStatusName", id)).ToArray());
        }

        [Test]
        public void DatabaseNameIsTheCatalogOfTheConnectString()
        {
            string connect = clsGlobal.connectString;
            try
            {
                // Only "Initial Catalog" is recognised, regardless of case and spaces and with or
                // without a closing ';'. "Database=" and an empty string both give "".
                var names = new[] { "Data Source=x;Initial Catalog=Sales;User ID=sa;", "initial catalog = Sales ;", "Data Source=x;Initial Catalog=Sales", "Data Source=x;Database=Sales;", "" }
                    .Select(s => { clsGlobal.connectString = s; return clsGlobal.getDbName(); });
                Assert.AreEqual(new[] { "Sales", "Sales", "Sales", "", "" }, names.ToArray());
            }
            finally
            {
                // connectString is static and shared, so it is restored even when the assert
                // fails, and later tests keep their database.
                clsGlobal.connectString = connect;
            }
        }
    }
}
