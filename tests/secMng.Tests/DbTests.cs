using System;
using System.Data;
using System.Data.SqlClient;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using NUnit.Framework;
using static secMng.Tests.TestSupport;

namespace secMng.Tests
{
    /// <summary>
    /// The database jobs through the programs' own classes against the SQL Server stand-in
    /// (127.0.0.1,11433, started by test.sh). Each test adds its own rows (PC names 'DBTEST...')
    /// and removes them again.
    /// </summary>
    [TestFixture]
    public class DbTests
    {
        const int ParamID = 990001;

        [OneTimeSetUp]
        public void LoadParams()
        {
            Assert.IsTrue(ixteNia.clsGlobal.reloadParams());
            Assert.IsTrue(secMngService.clsGlobal.reloadParams());
        }

        [TearDown]
        public void RemoveTestRows()
        {
            Sql("delete from AdminQueue where PcID in (select ID from PC where PC_Name like 'DBTEST%') "
                + "or -PcID - 1000000 in (select ID from PC where PC_Name like 'DBTEST%') or CmdText = 'dbtest'");
            Sql("delete from PC where PC_Name like 'DBTEST%'");
            Sql("delete from Param where ID = @p0", ParamID);
        }

        static int AddQueueRow(int pcID, int order, int actionID, int statusID, int requesterID, bool wait)
        {
            DateTime t = new DateTime(2024, 5, 6, 7, 8, 9, 123);
            return Insert("AdminQueue", "PcID", pcID, "ExecOrder", order, "ActionID", actionID, "StatusID", statusID, "RequesterID", requesterID,
                "WaitOnCompletion", wait, "RetryCount", 2, "CmdText", "dbtest", "ExpirationDate", t.AddMinutes(30), "CreationDate", t,
                "LastUpdateDate", t.AddMilliseconds(2), "RestartBeforeExecute", false, "RunWithUI", false);
        }

        [Test]
        public void ParamInitUpdateDeleteRoundTrip()
        {
            var p = new ixteNia.clsParam();
            p.init(ParamID);
            p.descr = "DBTEST host";
            p.value = "1";
            p.update();

            var q = new ixteNia.clsParam();
            q.init(ParamID);
            Assert.AreEqual("DBTEST host", q.descr);
            Assert.AreEqual("1", q.value);
            q.value = "2";
            q.update();
            Assert.AreEqual("2", Rows("select Value from Param where ID = @p0", ParamID).Rows[0][0]);

            var r = new ixteNia.clsParam();
            r.init(ParamID);
            r.delete();
            Assert.AreEqual(0, Rows("select * from Param where ID = @p0", ParamID).Rows.Count);
        }

        [Test]
        public void AdminQueueSaveLoadExecuteAndCancel()
        {
            int pcID = AddPc("DBTEST-Q");
            using (var form = new ixteNia.frmMain())
            {
                form.SetupFileName = "setup.exe";
                form.SetupArguments = "/dir=x";
                form.FtpIP = "127.0.0.1";
                form.FtpPort = "2121";
                form.FtpUserName = "ftpuser";
                form.FtpPassword = "ftppass";
                form.DisableFtpPassive = true;
                form.LogLastLinesNumber = "50";
                form.AppNameToStart = "app.exe";
                form.AppArgumentsToStart = "/run";
                form.EnableLockPc = true;
                var adm = new ixteNia.clsAdminQueue();
                Assert.IsTrue(adm.createRemoteUpdateRecords(pcID, form));
                // Saving again replaces the queue instead of adding to it.
                Assert.IsTrue(adm.createRemoteUpdateRecords(pcID, form));
            }

            DataTable rows = Rows("select * from AdminQueue where PcID = @p0 order by ExecOrder", pcID);
            Assert.AreEqual(new[] { 1, 2, 3, 4, 5 }, rows.Rows.Cast<DataRow>().Select(x => (int)x["ExecOrder"]).ToArray());
            Assert.AreEqual(new[] { 1, 2, 2, 6, 2 }, rows.Rows.Cast<DataRow>().Select(x => (int)x["ActionID"]).ToArray());
            Assert.IsTrue(rows.Rows.Cast<DataRow>().All(x => (int)x["StatusID"] == 1 && (int)x["RequesterID"] == 0));
            Assert.AreEqual("/dir=x /log /silent", rows.Rows[0]["CmdArguments"]);
            Assert.AreEqual(";passive;;log=50;", rows.Rows[0]["Info1"]);
            Assert.AreEqual(true, rows.Rows[0]["WaitOnCompletion"]);
            Assert.AreEqual(true, rows.Rows[2]["RunWithUI"]);

            using (var form = new ixteNia.frmMain())
            {
                Assert.IsTrue(new ixteNia.clsAdminQueue().loadData(pcID, form));
                Assert.AreEqual("setup.exe", form.SetupFileName);
                Assert.AreEqual("2121", form.FtpPort);
                Assert.AreEqual("ftpuser", form.FtpUserName);
                Assert.AreEqual("app.exe", form.AppNameToStart);
                Assert.AreEqual("50", form.LogLastLinesNumber);
                Assert.IsTrue(form.DisableFtpPassive);
                Assert.IsTrue(form.EnableLockPc);
            }

            Sql("update AdminQueue set RetryCount = 0, ShortInfo = 'old' where PcID = @p0", pcID);
            Assert.IsTrue(new ixteNia.clsAdminQueue().executeRemoteUpdate(pcID));
            rows = Rows("select * from AdminQueue where PcID = @p0 order by ExecOrder", pcID);
            Assert.IsTrue(rows.Rows.Cast<DataRow>().All(x => (int)x["RequesterID"] == ixteNia.clsGlobal.myPcID
                && (int)x["StatusID"] == 2 && (int)x["RetryCount"] == 2 && x["ShortInfo"] == DBNull.Value));

            Assert.IsTrue(new ixteNia.clsAdminQueue().cancelRemoteUpdate(pcID, true));
            int thirdID = (int)rows.Rows[2]["ID"];
            Assert.IsTrue(new ixteNia.clsAdminQueue().cancelRemoteUpdate(pcID, false, thirdID));
            rows = Rows("select ID, RequesterID, StatusID from AdminQueue where PcID = @p0 order by ExecOrder", pcID);
            Assert.AreEqual(new[] { 0, 0, ixteNia.clsGlobal.myPcID, 0, 0 },
                rows.Rows.Cast<DataRow>().Select(x => (int)x["RequesterID"]).ToArray());
            Assert.IsTrue(rows.Rows.Cast<DataRow>().All(x => (int)x["StatusID"] == 2));
        }

        [Test]
        public void PcGridShowsStatusRowsAndConnectedPcs()
        {
            int doneID = AddPc("DBTEST-A");
            AddPc("DBTEST-B");
            AddQueueRow(doneID, 1, 1, 4, 0, true);
            AddQueueRow(doneID, 4, 6, 2, 0, false);
            Sql("insert into AdminQueue (PcID, ActionID, Info1) values (@p0, -1, '1.2.3')", -(doneID + 1000000));

            using (var form = new Form())
            using (var grid = new DataGridView())
            {
                form.Controls.Add(grid);
                var pc = new ixteNia.clsPc();
                try
                {
                    pc.fillListDataGridView(grid, false);
                    DataGridViewRow a = GridRow(grid, "DBTEST-A"), b = GridRow(grid, "DBTEST-B");
                    Assert.AreEqual("Done", a.Cells["Status"].Value);
                    Assert.AreEqual(Color.Green, a.Cells["Status"].Style.BackColor);
                    Assert.AreEqual("", b.Cells["Status"].Value);
                    Assert.AreEqual(Color.White, b.Cells["Status"].Style.BackColor);

                    // "show exe status": DBTEST-A holds a session of the main application.
                    ixteNia.clsGlobal.showCustomColumn = true;
                    using (var cn = new SqlConnection(ixteNia.clsGlobal.connectString + "Workstation ID=DBTEST-A;"))
                    {
                        cn.Open();
                        pc.fillListDataGridView(grid, true);
                    }
                    Assert.AreEqual("V 1.2.3", GridRow(grid, "DBTEST-A").Cells["App status"].Value);
                    Assert.AreEqual(Color.Green, GridRow(grid, "DBTEST-A").Cells["App status"].Style.BackColor);
                    Assert.AreEqual("X", GridRow(grid, "DBTEST-B").Cells["App status"].Value);

                    // "show all rows": one row per queue step, with its action name.
                    ixteNia.clsGlobal.showAllRows = true;
                    pc.fillListDataGridView(grid, false);
                    var actions = grid.Rows.Cast<DataGridViewRow>()
                        .Where(x => (x.Cells["PC name"].Value as string) == "DBTEST-A")
                        .Select(x => x.Cells["Action"].Value).ToArray();
                    Assert.AreEqual(new object[] { "Install", "LockPc" }, actions);
                }
                finally
                {
                    ixteNia.clsGlobal.showCustomColumn = false;
                    ixteNia.clsGlobal.showAllRows = false;
                }
            }
        }

        static DataGridViewRow GridRow(DataGridView grid, string pcName)
        {
            return grid.Rows.Cast<DataGridViewRow>().Single(x => (x.Cells["PC name"].Value as string) == pcName);
        }

        [Test]
        public void ServiceActionPicksRequestedRowInOrderAndSavesStatus()
        {
            int pcID = MyPcID();
            try
            {
                // ExecOrder below 0 puts these rows before any other test's rows of this PC.
                AddQueueRow(pcID, -5, 2, 4, 7, true);   // done
                AddQueueRow(pcID, -4, 2, 3, 7, false);  // active without WaitOnCompletion
                AddQueueRow(pcID, -3, 2, 2, 0, true);   // to do, but not requested
                int todo = AddQueueRow(pcID, -2, 2, 2, 7, false);
                int failed = AddQueueRow(pcID, -1, 2, 5, 7, true);

                var action = new secMngService.clsAction();
                Assert.IsTrue(action.init());
                Assert.AreEqual(todo, action.id);

                action.updateExecutionProgressAndStatus(secMngService.clsGlobal.Status.Done);
                DataRow row = Rows("select * from AdminQueue where ID = @p0", todo).Rows[0];
                Assert.AreEqual(4, row["StatusID"]);
                Assert.AreEqual(-1, row["RetryCount"]);
                Assert.That((DateTime)row["LastUpdateDate"], Is.EqualTo(DateTime.Now).Within(TimeSpan.FromMinutes(1)));
                StringAssert.Contains("Status -- Done", (string)row["Info"]);

                // A failed step that waits for completion comes next and holds the queue.
                action = new secMngService.clsAction();
                Assert.IsTrue(action.init());
                Assert.AreEqual(failed, action.id);
            }
            finally
            {
                Sql("delete from AdminQueue where PcID = @p0 and CmdText = 'dbtest'", pcID);
            }
        }

        [TestCase("Password=AccessControl1!", "Password=wrong", "select * from PC", "Login failed for user 'sa'")]
        [TestCase("", "", "select * from NoSuchTable", "Invalid object name 'NoSuchTable'")]
        public void DatabaseErrorIsLoggedAndGivesEmptyDataSet(string from, string to, string sql, string message)
        {
            string connect = ixteNia.clsGlobal.connectString;
            try
            {
                if (from.Length > 0) ixteNia.clsGlobal.connectString = connect.Replace(from, to);
                DataSet ds = new ixteNia.clsDB().getDataSetBySql(sql);
                Assert.AreEqual(0, ds.Tables.Count);
                StringAssert.Contains("ERROR getDataSetBySql -- " + message, Log("remoteUpdtManagerLog"));
            }
            finally
            {
                ixteNia.clsGlobal.connectString = connect;
            }
        }
    }
}
