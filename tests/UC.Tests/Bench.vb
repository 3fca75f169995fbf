''' <summary>
''' What the UC tests share, started once: the controller stand-in (stubs/modbusdevice) with its
''' sample registers (controllers.dat, made for Form1) on Modbus TCP at a free port of 15050-15059 and
''' on Modbus RTU at one end of a socat pty pair, whose other end is COM1 for the driver stand-in
''' (Form1's modem line device dials it; "Other Modem" dials a port where nobody answers); and the
''' one thread with a message loop for the windows: Mono's WindowsFormsSynchronizationContext posts
''' (the control's RaiseEventAsync) to the thread that made the first control, for good.
''' </summary>
<SetUpFixture>
Public Class Bench
    Public Shared Port As Integer
    Public Shared ClosedPort As Integer
    Private Shared device As Process
    Private Shared cable As Process
    Private Shared host As Control
    Private Shared ui As Thread
    Private Shared dir As String

    <OneTimeSetUp>
    Public Sub Start()
        Dim ready As New ManualResetEvent(False)
        ui = New Thread(Sub()
                            host = New Control
                            host.CreateControl()
                            ready.Set()
                            Application.Run()
                        End Sub)
        ui.Start()
        ready.WaitOne()
        Dim root = Path.GetFullPath(Path.Combine(TestContext.CurrentContext.TestDirectory, "..", "..", ".."))
        dir = Path.Combine(Path.GetTempPath(), "uc_tests_" & Process.GetCurrentProcess().Id)
        Directory.CreateDirectory(dir)
        Dim com = Path.Combine(dir, "com1"), dev = Path.Combine(dir, "dev1")
        cable = Process.Start(New ProcessStartInfo("socat", String.Format("pty,raw,echo=0,link={0} pty,raw,echo=0,link={1}", com, dev)) With {.UseShellExecute = False})
        Dim t0 = Now
        Do Until (File.Exists(com) And File.Exists(dev)) Or Now > t0.AddSeconds(5)
            Thread.Sleep(20)
        Loop
        Port = FreePort(15050)
        ClosedPort = FreePort(Port + 1)
        device = Process.Start(New ProcessStartInfo("python3", String.Format("""{0}"" --data ""{1}"" --tcp {2} --rtu ""{3}""", Path.Combine(root, "stubs", "modbusdevice", "modbusdevice.py"), Path.Combine(root, "stubs", "modbusdevice", "controllers.dat"), Port, dev)) With {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True})
        device.BeginOutputReadLine()
        t0 = Now
        Do Until CanConnect(Port) Or Now > t0.AddSeconds(10)
            Thread.Sleep(50)
        Loop
        Environment.SetEnvironmentVariable("MODBUSM_COM1", com)
        Environment.SetEnvironmentVariable("MODBUSM_LINE0", "Intel(R) 536EP Modem=127.0.0.1:" & Port)
        Environment.SetEnvironmentVariable("MODBUSM_LINE1", "Other Modem=127.0.0.1:" & ClosedPort)
    End Sub

    <OneTimeTearDown>
    Public Sub StopAll()
        OnUI(Sub() Application.ExitThread())
        ui.Join(10000)
        For Each p In {device, cable}
            If Not p.HasExited Then p.Kill()
        Next
        Directory.Delete(dir, True)
    End Sub

    Public Shared Function OnUI(Of T)(ByVal work As Func(Of T)) As T
        Return CType(host.Invoke(work), T)
    End Function

    Public Shared Sub OnUI(ByVal work As Action)
        host.Invoke(work)
    End Sub

    ''' <summary>A controller sends an event frame: "slave word word ..."</summary>
    Public Shared Sub SendEvent(ByVal line As String)
        device.StandardInput.WriteLine(line)
        device.StandardInput.Flush()
    End Sub

    Private Shared Function FreePort(ByVal first As Integer) As Integer
        For p = first To 15059
            Try
                Dim l As New TcpListener(IPAddress.Loopback, p)
                l.Start()
                l.Stop()
                Return p
            Catch ex As SocketException
            End Try
        Next
        Throw New InvalidOperationException("no free port in 15050-15059")
    End Function

    Private Shared Function CanConnect(ByVal p As Integer) As Boolean
        Try
            Using c As New TcpClient("127.0.0.1", p)
                Return True
            End Using
        Catch ex As SocketException
            Return False
        End Try
    End Function

End Class
