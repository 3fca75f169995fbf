''' <summary>
''' The scan loop's data (CollectionLoop, ClassLoopData).
''' </summary>
<TestFixture>
Public Class LoopTests

    ''' <summary>
    ''' Two requests with one key share a single ClassLoopData and data array, counted by RefCount;
    ''' a request with another key gets its own.
    ''' </summary>
    <Test>
    Public Sub RequestsWithOneKeyShareDataUntilTheLastIsRemoved()
        Dim cl As New CollectionLoop
        ' Add returns the very request the collection holds, which the paramData check below
        ' relies on.
        Dim first = cl.Add("CTR2", 2, 4, 194, 1, 3, 30, {0S, 0S}, False, False)
        cl.Add("CTR2", 2, 4, 130, 1, 5, 60, {0S}, False, False)
        ' The fifth argument sets the data length (19 words here), and the last is the sKey that
        ' Item("io") looks up.
        cl.Add("IOCTR2", 2, 4, 780, 19, 3, 30, {0S}, False, False, "io")
        Assert.AreEqual(3, cl.Count)
        Assert.AreEqual(New Short() {10}, cl("CTR2"), "new data of Length words, the first one 10")
        Assert.AreEqual(19, cl("IOCTR2").Length)
        Assert.AreEqual(2, cl.loopData("CTR2").RefCount)
        Assert.AreEqual(3, cl.loopData("CTR2").maxRetry, "the first request's settings stay")
        Assert.AreSame(cl.Item("io"), cl.Item(3), "by sKey or by position")
        ' Positions are 1-based: Item(1) is the first request added.
        Assert.AreEqual(194, cl.Item(1).TPLCmd)
        Dim values() As Short = {&H60}
        cl("CTR2") = values
        values(0) = 0
        Assert.AreEqual(&H60, cl("CTR2")(0), "the data is copied in")
        first.paramData(0) = 7
        Assert.AreEqual(7, cl.Item(1).paramData(0))
        ' Removing position 1 twice takes out both CTR2 requests, because the second slides to
        ' position 1; RefCount goes from 2 to 1, and then the shared data is dropped.
        cl.Remove(1)
        Assert.AreEqual(1, cl.loopData("CTR2").RefCount)
        Assert.AreEqual(&H60, cl("CTR2")(0), "kept while a request uses it")
        cl.Remove(1)
        Assert.IsNull(cl.loopData("CTR2"))
        Assert.IsNull(cl("CTR2"))
        Assert.AreEqual(1, cl.Count)
        Assert.AreEqual("IOCTR2", cl.Item(1).Key)
    End Sub

    ''' <summary>
    ''' With the last Add argument True, the request and its loop data start in error, with the
    ''' error already marked as raised.
    ''' </summary>
    <Test>
    Public Sub RequestAddedInComErrorStartsInError()
        Dim cl As New CollectionLoop
        Dim clb = cl.Add("CTR5", 5, 4, 194, 1, 3, 30, {0S}, False, True)
        Assert.IsTrue(clb.ToRetry)
        Assert.AreEqual(100, clb.NbrRetry)
        Dim ld = cl.loopData("CTR5")
        Assert.IsTrue(ld.ToRetry)
        Assert.IsTrue(ld.isErrorRaised)
        Assert.IsTrue(ld.MaxRetryReached)
        Assert.IsFalse(ld.ErrorToRaise, "already raised")
        ' ShouldTryCommunication allows one try and then refuses until its throttle period passes;
        ' after ForceVerification it allows two tries before refusing again.
        Assert.IsTrue(ld.ShouldTryCommunication, "long past the first error: once a minute")
        Assert.IsFalse(ld.ShouldTryCommunication)
        ld.ForceVerification()
        Assert.IsTrue(ld.ShouldTryCommunication, "a forced verification goes through")
        Assert.IsTrue(ld.ShouldTryCommunication, "and clears the minute's throttle base")
        Assert.IsFalse(ld.ShouldTryCommunication)
    End Sub

    ''' <summary>
    ''' MaxRetryReached is true when the error count since NoError is a multiple of maxRetry: true
    ''' at 0 and 3, false at 2 and 4.
    ''' </summary>
    <Test>
    Public Sub ErrorIsRaisedAfterMaxRetryAndMinSecondError()
        Dim ld As New ClassLoopData With {.maxRetry = 3, .minSecondError = 1}
        Assert.IsTrue(ld.MaxRetryReached, "0 Mod 3 right after NoError")
        ld.NewError()
        ld.NewError()
        Assert.IsFalse(ld.MaxRetryReached)
        Assert.IsFalse(ld.ErrorToRaise, "the first error was just now")
        ld.NewError()
        Assert.IsTrue(ld.MaxRetryReached)
        ' Sleeping 2.1 s carries the first error past the 1 s minSecondError.
        Thread.Sleep(2100)
        Assert.IsTrue(ld.ErrorToRaise, "minSecondError passed since the first error")
        Assert.IsTrue(ld.ShouldTryCommunication, "not yet raised: no throttling")
        ld.ErrorRaised()
        Assert.IsFalse(ld.ErrorToRaise, "raised once")
        Assert.IsTrue(ld.ShouldTryCommunication, "within DelayTryingCommunication of the first error")
        ld.NewError()
        Assert.IsFalse(ld.MaxRetryReached)
        ' NoError resets the count and the raised state, so the next error starts a new sequence.
        ld.NoError()
        Assert.IsFalse(ld.isErrorRaised)
        Assert.IsTrue(ld.MaxRetryReached)
        ld.NewError()
        Assert.IsFalse(ld.ErrorToRaise, "new sequence, new first error date")
    End Sub

End Class
