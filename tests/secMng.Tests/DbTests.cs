/*
 * Runs two queue classes against a live database: secMngService.clsAction choosing the next
 * AdminQueue row and saving its status, and ixteNia.clsAdminQueue loading a row by ID and writing
 * it back. Each test inserts its rows through AddQueueRow, reads results back with Rows, and
 * deletes its rows in a finally block. The fixture calls reloadParams once before any test and
 * stops at once if it returns false.
 */
using System;
using System.Data;
using NUnit.Framework;
using static secMng.Tests.TestSupport;

namespace secMng.Tests
{
    /// <summary>
    /// The database jobs through the programs' own classes against the SQL Server stand-in
    /// (127.0.0.1,11433, started by test.sh). Each test adds its own rows (CmdText 'dbtest') and
    /// removes them again.
    /// </summary>
    [TestFixture]
    public class DbTests
    {
        [OneTimeSetUp]
        public void LoadParams()
        {
            Assert.IsTrue(secMngService.clsGlobal.reloadParams());
        }

        /// <summary>
        /// Inserts one AdminQueue row with two retries and fixed dates, and returns the new ID from
        /// Insert.
        /// </summary>
        static int AddQueueRow(int pcID, int order, int actionID, int statusID, int requesterID, bool wait)
        {
            // A fixed timestamp makes ExpirationDate 30 minutes after CreationDate and
            // LastUpdateDate 2 ms after it, so a LastUpdateDate near the current time later proves
            // that the row was rewritten.
            DateTime t = new DateTime(2024, 5, 6, 7, 8, 9, 123);
            return Insert("AdminQueue", "PcID", pcID, "ExecOrder", order, "ActionID", actionID, "StatusID", statusID, "RequesterID", requesterID,
                "WaitOnCompletion", wait, "RetryCount", 2, "CmdText", "dbtest", "ExpirationDate", t.AddMinutes(30), "CreationDate", t,
                "LastUpdateDate", t.AddMilliseconds(2), "RestartBeforeExecute", false, "RunWithUI", false);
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
                // Of the five rows this one carries the ID that init must return, since the rows
                // before it are done, active without waiting, or have RequesterID 0.
                int todo = AddQueueRow(pcID, -2, 2, 2, 7, false);
                int failed = AddQueueRow(pcID, -1, 2, 5, 7, true);

                var action = new secMngService.clsAction();
                Assert.IsTrue(action.init());
                Assert.AreEqual(todo, action.id);

                action.updateExecutionProgressAndStatus(secMngService.clsGlobal.Status.Done);
                DataRow row = Rows("select * from AdminQueue where ID = @p0", todo).Rows[0];
                Assert.AreEqual(4, row["StatusID"]);
                // Saving Done takes RetryCount from the inserted 2 down to -1.
                Assert.AreEqual(-1, row["RetryCount"]);
                // The inserted stamp lies in 2024, so a value within one minute of now can only
                // come from the save.
                Assert.That((DateTime)row["LastUpdateDate"], Is.EqualTo(DateTime.Now).Within(TimeSpan.FromMinutes(1)));
                StringAssert.Contains("Status -- Done", (string)row["Info"]);

                // A failed step that waits for completion comes next and holds the queue.
                action = new secMngService.clsAction();
                Assert.IsTrue(action.init());
                Assert.AreEqual(failed, action.id);
            }
            finally
            {
                // Matching on PcID and CmdText removes all five rows, even when an assertion above
                // has failed.
                Sql("delete from AdminQueue where PcID = @p0 and CmdText = 'dbtest'", pcID);
            }
        }

        [Test]
        public void AdminQueueStepLoadedByIdKeepsItsFlagsWhenSaved()
        {
            int pcID = MyPcID();
            int id = AddQueueRow(pcID, -1, 6, 4, 0, false);
            try
            {
                // Info1 is set outside the class, so the final check shows whether update keeps a
                // column it was not told to change.
                Sql("update AdminQueue set Info1=';lock;' where ID=@p0", id);
                // ixteNia has its own clsGlobal, and its parameters are loaded here, apart from
                // the fixture's secMngService load.
                Assert.IsTrue(ixteNia.clsGlobal.reloadParams());
                var step = new ixteNia.clsAdminQueue();
                step.init(id, null, null);
                step.StatusID = 2;
                step.update();
                // The item array must read exactly StatusID 2 and the unchanged Info1.
                Assert.AreEqual(new object[] { 2, ";lock;" }, Rows("select StatusID, Info1 from AdminQueue where ID = @p0", id).Rows[0].ItemArray);
            }
            finally
            {
                Sql("delete from AdminQueue where ID = @p0", id);
            }
        }
    }
}
