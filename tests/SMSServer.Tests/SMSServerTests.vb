' mdSMS's state is shared, so its tests stand in one class and run one after another.
Public Class SMSServerTests
    ''' <summary>
    ''' Registry key under HKLM whose values the tests write for the server (RemotePort, Comport)
    ''' and read back after getRegistrySettings.
    ''' </summary>
    Private Const SettingsKey As String = "SOFTWARE\SYRERIX\SMSServer"

    Shared Sub New()
        ' Mono keeps its emulated registry under this directory, so the tests' registry writes go
        ' to a temp folder; it is set in the shared constructor, before any test touches Registry.
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Path.GetTempPath(), "SMSServer.Tests.registry"))
        initDebugEventlog() ' as StartSMSServer does before InitComm
    End Sub

    <Fact>
    Public Sub StartedServerSendsEachDatagramAsAnSMSUntilStopped()
        Using modem As New ModemUnderSocat("")
            Dim port As Integer
            ' Binding to port 0 lets the OS pick a free UDP port; the probe is closed at once so
            ' the server can bind that port.
            Using probe As New UdpClient(0)
                port = CType(probe.Client.LocalEndPoint, IPEndPoint).Port
            End Using
            Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(SettingsKey)
                key.SetValue("RemotePort", port)
                key.SetValue("Comport", modem.Link)
            End Using
            Dim server As New Global.SMSServer.SMSServer()
            server.StartSMSServer()
            Using client As New UdpClient()
                ' Neither the empty datagram nor "Peter:Hello" should become an SMS; the byte
                ' counts match the texts, e.g. 16 characters plus vbCr gives 17.
                client.Send(New Byte() {}, 0, "127.0.0.1", port)
                client.Send(Text.Encoding.ASCII.GetBytes("Peter:Hello"), 11, "127.0.0.1", port)
                client.Send(Text.Encoding.ASCII.GetBytes("4712345678:Hello" & vbCr), 17, "127.0.0.1", port)
                client.Send(Text.Encoding.ASCII.GetBytes("4787654321:World" & vbCr), 17, "127.0.0.1", port)
                ' WaitFor returns every report, so this equality also proves the first two
                ' datagrams produced nothing and the order was kept.
                Assert.Equal({"SMS to 4712345678: Hello", "SMS to 4787654321: World"}, modem.WaitFor(2))
                Threading.Thread.Sleep(1000) ' the modem confirms the last SMS
                Assert.Equal(0, SMSQueue.Count)
                server.StopSMSServer()
                ' Sent after StopSMSServer, this datagram must not reach the modem; WaitFor(2)
                ' returns at once because two reports already exist, so the count shows no third
                ' one came during the 11 s wait.
                client.Send(Text.Encoding.ASCII.GetBytes("4712345678:Again"), 16, "127.0.0.1", port)
                Threading.Thread.Sleep(11000)
                Assert.Equal(2, modem.WaitFor(2).Length)
                ' /proc/net/udp writes each local port as four uppercase hex digits after the
                ' address, e.g. 3896 becomes ":0F38 ".
                Assert.DoesNotContain(":" & port.ToString("X4") & " ", File.ReadAllText("/proc/net/udp")) ' the stopped server let its port go
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub GetRegistrySettingsWritesItsDefaultsIntoAnEmptyKey()
        ' Passing False makes the delete a no-op when the key is already missing.
        Registry.LocalMachine.DeleteSubKeyTree(SettingsKey, False)
        getRegistrySettings()
        ' The defaults must land both in the module's fields and, below, in the key itself.
        Assert.Equal({3896, "", "com1", False}, New Object() {remotePort, pinkode, Comport, DebugToEventLog})
        Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(SettingsKey)
            Assert.Equal({3896, "", "com1", False}, New Object() {key.GetValue("RemotePort"), key.GetValue("Pincode"), key.GetValue("Comport"), CBool(key.GetValue("Debug"))})
        End Using
    End Sub

    <Fact>
    Public Sub InitCommUnlocksTheSimOnlyWithItsPin()
        ' Each call starts a fresh modem that wants PIN 1234, so the SIM is locked again and the
        ' two calls cannot affect each other.
        Dim initCommWith = Function(pin As String)
                               Using modem As New ModemUnderSocat("1234")
                                   Comport = modem.Link
                                   pinkode = pin
                                   Return InitComm()
                               End Using
                           End Function
        Assert.False(initCommWith("4321"))
        Assert.True(initCommWith("1234"))
    End Sub

    <Fact>
    Public Sub ParseSMSEventSendsOnlyANumberedMessageCutTo150Characters()
        Using modem As New ModemUnderSocat("")
            Comport = modem.Link
            Assert.True(InitComm())
            ' No colon separates number and text here.
            Assert.False(ParseSMSEvent("4712345678 Hello"))
            Assert.False(ParseSMSEvent("Peter:Hello"))
            Assert.False(ParseSMSEvent("47.12345678:Hello")) ' the modem refuses the number
            ' Of the 200 characters only the first 150 are expected to reach the modem.
            Assert.True(ParseSMSEvent("4712345678:" & New String("x"c, 200)))
            Assert.Equal({"SMS to 4712345678: " & New String("x"c, 150)}, modem.WaitFor(1))
        End Using
    End Sub

    ' The modem stand-in on a pseudo-terminal under socat, with the SMS that it reports.
    Private Class ModemUnderSocat
        Implements IDisposable
        ''' <summary>
        ''' A fresh link name per instance keeps modems from successive tests apart.
        ''' </summary>
        Public ReadOnly Link As String = Path.Combine(Path.GetTempPath(), "ttyModem" & Guid.NewGuid().ToString("N"))
        Private ReadOnly reports As New List(Of String)
        Private ReadOnly socat As Process

        Public Sub New(ByVal pin As String)
            Dim modem As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Modem.exe")
            Dim info As New ProcessStartInfo("socat", "pty,raw,echo=0,link=" & Link & " EXEC:""mono " & modem & " " & pin & """")
            info.UseShellExecute = False
            info.RedirectStandardError = True
            socat = Process.Start(info)
            AddHandler socat.ErrorDataReceived, Sub(sender, e)
                                                    ' Other lines are dropped, and Data is Nothing once
                                                    ' the stream ends.
                                                    If e.Data IsNot Nothing AndAlso e.Data.StartsWith("SMS to ") Then
                                                        SyncLock reports
                                                            reports.Add(e.Data)
                                                        End SyncLock
                                                    End If
                                                End Sub
            socat.BeginErrorReadLine()
            ' Waits up to 10 s for socat to create the link; the constructor returns even if it
            ' never appears.
            Dim deadline As Date = Date.Now.AddSeconds(10)
            Do Until File.Exists(Link) OrElse Date.Now > deadline
                Threading.Thread.Sleep(50)
            Loop
        End Sub

        ' What it reported once count SMS are there, or after 30 seconds.
        Public Function WaitFor(ByVal count As Integer) As String()
            Dim deadline As Date = Date.Now.AddSeconds(30)
            Do Until reports.Count >= count OrElse Date.Now > deadline
                Threading.Thread.Sleep(100)
            Loop
            SyncLock reports
                Return reports.ToArray()
            End SyncLock
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ' WaitForExit makes sure socat is gone before the next test starts its own.
            socat.Kill()
            socat.WaitForExit()
        End Sub
    End Class
End Class
