''' <summary>
''' M9: the public helpers of COM and modGeneral, one test per group of related rules; the clock
''' that UCModbusNet's polling delay takes from the win32 stand-in.
''' </summary>
<TestFixture>
Public Class HelperTests

    <Test>
    Public Sub HexAndDecimalConversions()
        Assert.AreEqual(31, COM.Hex2Dec("1F"))
        Assert.AreEqual(43981, COM.Hex2Dec("abcd"), "lower-case digits")
        ' With "1G", the 1 is worth 16 and the G counts as 0, giving 16.
        Assert.AreEqual(16, COM.Hex2Dec("1G"), "a non-hex digit counts as 0")
        Assert.AreEqual(0, COM.Hex2Dec("  "))
        Assert.AreEqual("FF", COM.Dec2Hex("255"))
        ' 4294967296 is 2^32, which is 1 followed by eight zeros in hex.
        Assert.AreEqual("100000000", COM.Dec2Hex("4294967296"), "ten digits and more: quotient and remainder by 16")
        Assert.IsNull(COM.Dec2Hex("abc"))
        Assert.AreEqual("A", COM.Ascii("41"))
    End Sub

    <Test>
    Public Sub BinaryStrings()
        ' Each hex digit becomes four bits: 3 gives 0011 and A gives 1010.
        Assert.AreEqual("00111010", COM.Binaire("3A"))
        ' Substring(4) keeps the four bits of the lower-case a, which come out as 0000, and "z"
        ' also gives 0000.
        Assert.AreEqual("00000000", COM.Binaire("3a").Substring(4) & COM.Binaire("z"), "only upper-case A-F")
        Assert.AreEqual("A", COM.Hexa("1010"))
        ' "11" is read as 0011, which is 3.
        Assert.AreEqual("3", COM.Hexa("11"), "two bits read as padded to four")
        Assert.AreEqual("", COM.Hexa("10100"))
        ' Dropping x leaves "101", and inverting it gives "010".
        Assert.AreEqual("010", COM.BinaryNot("10x1"), "other characters are dropped")
        Assert.AreEqual("1110", COM.BinaryOr("1100", "1010"))
        Assert.AreEqual("", COM.BinaryOr("1100", "10"), "different lengths")
    End Sub

    <Test>
    Public Sub ZeroPadsOnTheLeftOnly()
        Assert.AreEqual("07", COM.Zero("7"))
        Assert.AreEqual("001F", COM.Zero("1F", 4))
        Assert.AreEqual("12345", COM.Zero("12345", 4), "never cut")
        Assert.AreEqual("00", COM.Zero(Nothing))
        ' Hex(10) is "A", and even with a length of 0 the result is padded to two digits.
        Assert.AreEqual("0A", COM.Zero(Hex(10), 0))
    End Sub

    <Test>
    Public Sub KeyFilters()
        ' Key code 8, backspace, passes both filters, so editing keys get through.
        For Each k In {8, Asc("0"), Asc("9"), Asc("a"), Asc("f"), Asc("A"), Asc("F")}
            Assert.IsTrue(COM.IsHexDigit(k), "hex " & k)
        Next
        For Each k In {Asc("g"), Asc("G"), Asc(" "), 0}
            Assert.IsFalse(COM.IsHexDigit(k), "hex " & k)
        Next
        Assert.IsTrue(COM.IsDigit(8) And COM.IsDigit(Asc("5")))
        Assert.IsFalse(COM.IsDigit(Asc("a")))
    End Sub

    <Test>
    Public Sub BytesAndByteStrings()
        Dim buffer(1) As Byte
        Dim errors As New List(Of String)
        AddHandler modGeneral.errortrt, Sub(n As String, d As String, l As String) errors.Add(l)
        ' A 2-byte buffer cannot hold the three bytes of "0AFF01", so the call returns 0 and
        ' raises errortrt once.
        Assert.AreEqual(0, ByteStr2Byte("0AFF01", buffer), "the buffer is too short")
        StringAssert.EndsWith("ByteStr2Byte", errors.Single(), "the error reaches errortrt")
        Assert.AreEqual("0AFF", Byte2ByteStr(New Byte() {&HA, &HFF}))
        Assert.AreEqual("0AFF", Byte2ByteStr(New Byte() {&HA, &HFF, 1}, 1), "length is the last index")
        ' The result is 4, the number of hex characters read, not the 2 bytes stored.
        Assert.AreEqual(4, ByteStr2Byte("0AFF", buffer))
        Assert.AreEqual(New Byte() {10, 255}, buffer)
        Assert.AreEqual("AB", Byte2Str(New Byte() {65, 66, 0, 67}), "ends at the first zero")
        Assert.AreEqual("ABC", MyByte2Str(New Byte() {65, 66, 0, 67}), "zeros skipped")
        Dim bytes(0) As Byte
        MyStr2Byte("AB", bytes)
        ' A 1-byte array grows to 2 + 2 = 4 bytes.
        Assert.AreEqual(New Byte() {65, 66, 0, 0}, bytes, "grown to the text + 2, zero after the text")
        bytes = New Byte() {9, 9, 9, 9, 9}
        MyStr2Byte("AB", bytes)
        Assert.AreEqual(New Byte() {65, 66, 0, 0, 0}, bytes, "a long enough array is cleared first")
    End Sub

    <Test>
    Public Sub DatesAndNulls()
        Assert.AreEqual(#1/2/2024 10:00:30 AM#, Str2Date("2024-01-02 10:00:30"))
        Dim errors As New List(Of String)
        AddHandler modGeneral.errortrt, Sub(n As String, d As String, l As String) errors.Add(l)
        Assert.AreEqual(New Date, Str2Date("no date"), "no exception, the empty date")
        StringAssert.EndsWith("Str2Date", errors.Single(), "the error reaches errortrt")
        ' Day 0 of the OLE Automation count is 30 Dec 1899, so noon is 0.5. CStr follows the
        ' culture's decimal separator, as Date2Str is expected to do.
        Assert.AreEqual(CStr(0.5), Date2Str(#12/30/1899 12:00:00 PM#), "OLE Automation day count")
        Assert.AreEqual(#1/2/2024 10:00:30 AM#, Str2Date(Date2Str(#1/2/2024 10:00:30 AM#)), "read back")
        ' The later date comes first, and the result is 30 seconds.
        Assert.AreEqual(30, StrCmpDate("2024-01-02 10:00:30", "2024-01-02 10:00:00"))
        Assert.AreEqual(DBNull.Value, IIfEmpty(""))
        Assert.AreEqual("", IIfNull(DBNull.Value))
        Assert.AreEqual(0, IIfNull0(DBNull.Value))
        Assert.AreEqual("12", IIfNull0("12"))
        Assert.AreEqual(1, IIfTrue(True))
        Assert.IsTrue(IsInt("2.5"), "CInt rounds")
        Assert.IsFalse(IsInt("x"))
    End Sub

    <Test>
    Public Sub WaitOnProgramWaitsForTheProgramToEnd()
        Dim program = Process.Start("sleep", "1")
        Dim t0 = Now
        Assert.AreEqual(0, AsyncShell.WaitOnProgram(program.Id))
        ' sleep 1 takes about a second, so 0.8 s allows for timer slack.
        Assert.GreaterOrEqual((Now - t0).TotalSeconds, 0.8)
        Assert.AreEqual(-1, AsyncShell.WaitOnProgram(program.Id), "no such process any more")
    End Sub

    <Test>
    Public Sub PollingDelayGoesByTheClock()
        'EllapsedMs: time since the last poll, as Notification stamps it (GetSystemTime's milliseconds)
        Dim uc As New UCModbusNet
        ' Reflection stamps the last poll as now, with the milliseconds from GetSystemTime. After
        ' a 300 ms sleep, EllapsedMs must fall between 250 and 700 ms.
        Dim st As SYSTEMTIME
        GetSystemTime(st)
        Dim flags = BindingFlags.NonPublic Or BindingFlags.Instance
        GetType(UCModbusNet).GetField("LastPollingDate", flags).SetValue(uc, Now)
        GetType(UCModbusNet).GetField("LastPollingDateMs", flags).SetValue(uc, CDbl(st.wMilliseconds))
        Thread.Sleep(300)
        Assert.That(CDbl(GetType(UCModbusNet).GetMethod("EllapsedMs", flags).Invoke(uc, Nothing)), [Is].InRange(250, 700))
    End Sub

End Class
