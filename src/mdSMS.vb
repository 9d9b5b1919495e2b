Imports OpenNETCF.IO.Ports
Imports System.Threading
Imports Microsoft.Win32
Imports System
Imports System.Data.SqlClient
Imports System.Timers
Imports System.Collections
Imports SMSServer.smsServerSocket

''' <summary>
''' Bridges UDP datagrams to a GSM modem on a serial port. smsServerSocket listens on a UDP port and
''' raises DataRecieved for text shaped "digits:message". SMSServer.DataRecived strips carriage
''' returns and queues the text in SMSQueue, where a background thread running checkSMSQueue picks
''' it up. That thread splits each entry in ParseSMSEvent and sends it with AT commands in SendSMS.
''' Serial replies pile up in a shared buffer guarded by bufferLock, and checkStatus clears it and
''' waits until the expected reply appears or statusTimer clears recvStatus after five seconds.
''' StartSMSServer sets the order: event log source, then defaults overwritten by registry values,
''' then InitComm, and only when that succeeds the UDP listener and the queue thread.
''' </summary>
Module mdSMS
    ''' <summary>
    ''' UDP port the listener binds to; comes from the registry, which gets 3896 written when the
    ''' value is missing or not positive.
    ''' </summary>
    Public remotePort As Integer
    ''' <summary>
    ''' Read by InitComm; StartSMSServer seeds them and getRegistrySettings replaces them.
    ''' </summary>
    Public Comport, pinkode As String
    ''' <summary>
    ''' Collects serial text from rs232Datareceived; checkStatus empties it before each wait and
    ''' searches it for the expected reply.
    ''' </summary>
    Private buffer As String
    Private bufferLock As New Object
    Private checkSMSQueueThread As Thread
    Private checkSMSQueueThreadStart As System.Threading.ThreadStart = New System.Threading.ThreadStart(AddressOf checkSMSQueue)
    Public newrs232 As OpenNETCF.IO.Ports.SerialPort
    ''' <summary>
    ''' True while checkStatus waits; statusTimerEvent sets it False when the timer elapses, which
    ''' ends the wait as a failure.
    ''' </summary>
    Public recvStatus As Boolean
    Public DebugEventlog As New System.Diagnostics.EventLog
    Public DebugToEventLog As Boolean
    Public statusTimer As New System.Timers.Timer()
    ''' <summary>
    ''' Synchronized wrapper because the UDP receive thread enqueues while the queue thread dequeues
    ''' and enqueues again.
    ''' </summary>
    Public SMSQueue As Queue = Queue.Synchronized(New Queue)
    Public StartProg As New smsServerSocket()

#Region "Startup/shutdown/Initialisation"

    Public Sub StartSMSQueueThread()
        Try
            ' Background thread, so the endless checkSMSQueue loop does not by itself keep the
            ' process running.
            checkSMSQueueThread = New System.Threading.Thread(checkSMSQueueThreadStart)
            checkSMSQueueThread.IsBackground = True
            checkSMSQueueThread.Name = "checkSMSQueueThreadStart"
            checkSMSQueueThread.SetApartmentState(Threading.ApartmentState.MTA)
            checkSMSQueueThread.Start()
        Catch ex As Exception
            If DebugToEventLog Then DebugEventlog.WriteEntry("Error in StartSMSQueueThread " & ex.Message, EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Registers the SMSServer source under the Application log if it is absent; any exception is
    ''' swallowed so startup goes on.
    ''' </summary>
    Public Sub initDebugEventlog()
        Try
            If System.Diagnostics.EventLog.SourceExists("SMSServer") = False Then
                System.Diagnostics.EventLog.CreateEventSource("SMSServer", "Application")
            End If
            DebugEventlog.Source = "SMSServer"
            DebugEventlog.Log = "Application"
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Opens the port at 9600 baud, 8 data bits, no parity, one stop bit, XOn/XOff, and checks that
    ''' the modem answers AT with OK. It then checks the SIM: READY returns True at once, otherwise
    ''' the PIN is sent and OK is required. Each failure closes the port and returns False, and an
    ''' exception is logged and returns the default False.
    ''' </summary>
    Public Function InitComm() As Boolean
        Try

            AddHandler statusTimer.Elapsed, AddressOf statusTimerEvent
            newrs232 = New SerialPort(Comport)
            newrs232.BaudRate = 9600
            newrs232.DataBits = 8
            newrs232.Parity = OpenNETCF.IO.Ports.Parity.None
            newrs232.StopBits = OpenNETCF.IO.Ports.StopBits.One
            newrs232.Handshake = OpenNETCF.IO.Ports.Handshake.XOnXOff
            newrs232.RtsEnable = True
            newrs232.DtrEnable = True
            ' Incoming serial data feeds buffer through rs232Datareceived, which every checkStatus
            ' call depends on.
            AddHandler newrs232.ReceivedEvent, New OpenNETCF.IO.Ports.SerialReceivedEventHandler(AddressOf rs232Datareceived)
            AddHandler newrs232.ErrorEvent, New OpenNETCF.IO.Ports.SerialErrorEventHandler(AddressOf rs232ErrorEvent)
            newrs232.Open()

            newrs232.WriteLine("AT" & vbCr)
            If checkStatus("OK") Then
                DebugEventlog.WriteEntry("Com port Initialized", EventLogEntryType.Information)
                ' AT+CPIN? asks for the SIM PIN state; a READY reply means no PIN has to be
                ' entered.
                newrs232.WriteLine("AT+CPIN?")
                If checkStatus("READY") Then
                    DebugEventlog.WriteEntry("SMS Modem Ready, Waiting for commands", EventLogEntryType.Information)
                    Return True
                Else
                    ' The PIN is sent in quotes, e.g. with pinkode 0000 the command is
                    ' AT+CPIN="0000".
                    newrs232.WriteLine("AT+CPIN=""" & pinkode & """")
                    If checkStatus("OK") Then
                        DebugEventlog.WriteEntry("SMS Modem Ready, Waiting for commands", EventLogEntryType.Information)
                        Return True
                    Else
                        DebugEventlog.WriteEntry("SMS Modem Failed to initialise with pincode", EventLogEntryType.Error)
                        newrs232.Close()
                        Return False
                    End If
                End If
            Else
                DebugEventlog.WriteEntry("Can't Initialize communication to com port", EventLogEntryType.Error)
                newrs232.Close()
                Return False
            End If

        Catch ex As Exception
            DebugEventlog.WriteEntry("Error when Initializing Communication, " & ex.Message, EventLogEntryType.Error)
        End Try
    End Function

#End Region

    Private Sub rs232Datareceived(ByVal sender As Object, ByVal e As OpenNETCF.IO.Ports.SerialReceivedEventArgs)
        Try
            ' Serializes appends with the reset of buffer in checkStatus.
            SyncLock bufferLock
                buffer = buffer & newrs232.ReadExisting
            End SyncLock
            System.Console.WriteLine("Data Received " & buffer)
        Catch ex As Exception
            If DebugToEventLog Then DebugEventlog.WriteEntry("Error in rs232Datareceived " & ex.Message, EventLogEntryType.Error)
        End Try
    End Sub


#Region "Rs232 functions"

    ''' <summary>
    ''' Attached in InitComm; the Try block is empty, so serial errors are taken in with no action.
    ''' </summary>
    Public Sub rs232ErrorEvent(ByVal sender As Object, ByVal e As OpenNETCF.IO.Ports.SerialErrorEventArgs)
        Try
        Catch ex As Exception
            If DebugToEventLog Then DebugEventlog.WriteEntry("Error in rs232ErrorEvent " & ex.Message, EventLogEntryType.Error)
        End Try
    End Sub

#End Region

#Region "smsFunctions"


    ''' <summary>
    ''' Opens or creates the SMSServer key under HKLM SOFTWARE and writes a default back for each
    ''' empty value. A missing RemotePort reads as Nothing, CInt gives 0, so 3896 is stored.
    ''' Exceptions are swallowed, which leaves the values the caller set beforehand.
    ''' </summary>
    Public Sub getRegistrySettings()
        Dim RegSub As RegistryKey
        Try
            RegSub = Registry.LocalMachine.CreateSubKey("SOFTWARE\SYRERIX\SMSServer")
            remotePort = CInt(RegSub.GetValue("RemotePort"))
            If remotePort <= 0 Then
                RegSub.SetValue("RemotePort", 3896)
                remotePort = 3896
            End If
            ' A missing Pincode becomes an empty string, so InitComm would send AT+CPIN="" when
            ' the SIM is not READY.
            pinkode = CStr(RegSub.GetValue("Pincode"))
            If pinkode = "" Then
                RegSub.SetValue("Pincode", "")
                pinkode = ""
            End If
            Comport = CStr(RegSub.GetValue("Comport"))
            If Comport = "" Then
                RegSub.SetValue("Comport", "com1")
                Comport = "com1"
            End If
            ' A missing Debug value converts to False; either branch writes the current value
            ' back, so the key always holds an explicit Debug entry afterwards.
            DebugToEventLog = CBool(RegSub.GetValue("Debug"))
            If DebugToEventLog = False Then
                RegSub.SetValue("Debug", False)
            Else
                If DebugToEventLog = True Then
                    RegSub.SetValue("Debug", True)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Handles at most one message per pass and sleeps five seconds after every pass, so it sends
    ''' at most one SMS every five seconds. An exception leaves the loop and ends the thread.
    ''' </summary>
    Public Sub checkSMSQueue()
        Try
            Do
                If SMSQueue.Count > 0 Then
                    Dim SMSText As String = CStr(SMSQueue.Dequeue())
                    System.Console.WriteLine(SMSText)
                    If ParseSMSEvent(SMSText) Then
                        Thread.Sleep(5000)
                    Else
                        ' A failed message goes back at the tail and is retried without limit;
                        ' e.g. queue [A, B] with A failing becomes [B, A].
                        SMSQueue.Enqueue(SMSText)
                        Thread.Sleep(5000)
                    End If
                Else
                    Thread.Sleep(5000) 'sleep 5 sec. when SMSQueue is empty, other se use som CPU for nothing...
                End If
            Loop
        Catch ex As Exception
            If DebugToEventLog Then DebugEventlog.WriteEntry("Error in checkSMSQueue " & ex.Message, EventLogEntryType.Error)
        End Try
    End Sub

    Public Function ParseSMSEvent(ByVal Message As String) As Boolean
        Try
            If Message.Length > 0 Then
                Dim MobileNr As String
                Dim SMSMessage As String
                ' Splits at the first colon: "12345:Hi" gives nIndex 6, MobileNr "12345" and
                ' SMSMessage Right(text, 8 - 6) = "Hi". Empty text or text with no colon falls
                ' through and returns the default False.
                Dim nIndex As Integer = InStr(Message, ":")
                If nIndex > 0 Then
                    MobileNr = Microsoft.VisualBasic.Left(Message, nIndex - 1)
                    SMSMessage = Microsoft.VisualBasic.Right(Message, Message.Length - (MobileNr.Length + 1))

                    ' A non-numeric prefix returns False, so checkSMSQueue puts the message back
                    ' in the queue.
                    If IsNumeric(MobileNr) = False Then
                        If DebugToEventLog Then EventLog.WriteEntry("SMSServer", " No mobilenumber defined ", EventLogEntryType.Error)
                        Return False
                    Else
                        ' The body is cut to 150 characters before sending, while the log entry
                        ' records the full text.
                        If SendSMS(MobileNr, Microsoft.VisualBasic.Left(SMSMessage, 150)) Then
                            If DebugToEventLog Then DebugEventlog.WriteEntry("SMS Server SMS Send to " & MobileNr & " Message : " & SMSMessage, EventLogEntryType.Information)
                            Return True
                        Else
                            Return False
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            If DebugToEventLog Then DebugEventlog.WriteEntry("Error in ParseSMSEvent " & ex.Message, EventLogEntryType.Error)
        End Try
    End Function


    ''' <summary>
    ''' Runs AT expecting OK, then AT+CMGF=1 (text mode) expecting OK, then AT+CMGS with the number
    ''' expecting the "&gt;" prompt, then the body, expecting a "+CMGS:" reply. Each step waits up
    ''' to five seconds in checkStatus; a miss logs and returns False, and an exception returns the
    ''' default False.
    ''' </summary>
    Public Function SendSMS(ByVal MobileNr As String, ByVal SMSMessage As String) As Boolean
        Try
            newrs232.WriteLine("AT" & vbCr)
            If checkStatus("OK") Then
                newrs232.WriteLine("AT+CMGF=1" & vbCr)
                If checkStatus("OK") Then
                    newrs232.WriteLine("AT+CMGS=""" & MobileNr & """" & vbCr)
                    If checkStatus(">") Then
                        newrs232.WriteLine(SMSMessage & vbCr)
                        ' Chr(26) is Ctrl+Z, which ends the message text in SMS text mode and
                        ' makes the modem send it.
                        newrs232.WriteLine(Chr(26))
                        If checkStatus("+CMGS:") Then
                            Console.WriteLine("+CMGS: Received")
                        Else
                            If DebugToEventLog Then DebugEventlog.WriteEntry("SMS Server failed to Send SMS to " & MobileNr & " Message : " & SMSMessage, EventLogEntryType.Error)
                            Return False
                        End If
                    Else
                        If DebugToEventLog Then DebugEventlog.WriteEntry("SMS Server failed to Send SMS to " & MobileNr & " Message : " & SMSMessage, EventLogEntryType.Error)
                        Return False
                    End If
                Else
                    If DebugToEventLog Then DebugEventlog.WriteEntry("SMS Server failed to Send SMS to " & MobileNr & " Message : " & SMSMessage, EventLogEntryType.Error)
                    Return False
                End If
                ' Reached only after "+CMGS:" arrived; empties both serial buffers before True is
                ' returned.
                newrs232.DiscardOutBuffer()
                newrs232.DiscardInBuffer()
            Else
                If DebugToEventLog Then DebugEventlog.WriteEntry("SMS Server Serial not ready", EventLogEntryType.Error)
                Return False
            End If
            Return True
        Catch ex As Exception
            If DebugToEventLog Then DebugEventlog.WriteEntry("Error in SendSMS " & MobileNr & " Message : " & SMSMessage & " " & ex.Message, EventLogEntryType.Error)
        End Try
    End Function


    ''' <summary>
    ''' Runs on a timer thread after five seconds; clearing recvStatus makes the checkStatus loop
    ''' return False.
    ''' </summary>
    Public Sub statusTimerEvent(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        Try
            recvStatus = False
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Starts the five-second timer, empties buffer, then polls in a tight loop until the expected
    ''' text shows up in buffer or recvStatus drops. The timer is stopped on every exit path.
    ''' </summary>
    Public Function checkStatus(ByRef status As String) As Boolean
        Try
            statusTimer.Interval = 5000
            statusTimer.Enabled = True
            SyncLock bufferLock
                buffer = ""
            End SyncLock
            recvStatus = True
            Do
                If recvStatus = False Then
                    statusTimer.Enabled = False
                    checkStatus = False
                    Return False
                End If
            Loop Until InStr(buffer, status)
            statusTimer.Enabled = False
            Return True
        Catch ex As Exception
            statusTimer.Enabled = False
            checkStatus = False
            If DebugToEventLog Then DebugEventlog.WriteEntry("checkStatus " & ex.Message, EventLogEntryType.Error)
        End Try
    End Function

#End Region

End Module

#Region "Server Functions"


    Public Class SMSServer
        Private DebugEvents As Boolean

        Public Sub New()

        End Sub

        Public Sub StartSMSServer()
            Try
                initDebugEventlog()
                ' These values stay in effect only where getRegistrySettings throws before
                ' assigning the matching setting, since an empty registry value is replaced with
                ' that method's own default.
                Comport = "com4"
                remotePort = 3896
                pinkode = "0000"
                getRegistrySettings()
                If InitComm() = True Then
                    ' The handler is attached before the listener starts so that no valid datagram
                    ' is raised without a subscriber; the queue thread starts last.
                    AddHandler StartProg.DataRecieved, AddressOf DataRecived
                    StartProg.SMSServerStart()
                    StartSMSQueueThread()
                Else
                    DebugEventlog.WriteEntry("Could not Initialize SMS Server, errors !!!!!", EventLogEntryType.Error)
                End If
            Catch ex As Exception
                If DebugToEventLog Then DebugEventlog.WriteEntry("Error in StartSMSServer " & ex.Message, EventLogEntryType.Error)
            End Try

        End Sub

        ''' <summary>
        ''' Stops the UDP listener, then closes the serial port; any exception, including one from
        ''' calling this before a successful start, is ignored.
        ''' </summary>
        Public Sub StopSMSServer()
            Try
                StartProg.SMSServerStop()
                newrs232.Close()
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Only carriage returns are removed; the text keeps its "number:text" form for
        ''' ParseSMSEvent.
        ''' </summary>
        Public Sub DataRecived(ByVal time As Date, ByVal source As String, ByVal data As String)
            Try
                Try
                    data = data.Replace(vbCr, "")
                    SMSQueue.Enqueue(data)
                Catch ex As Exception

                End Try
            Catch ex As Exception
                If DebugToEventLog Then DebugEventlog.WriteEntry("Error in SMSServer - DataRecieved " & ex.Message, EventLogEntryType.Error)
            End Try
        End Sub

    End Class

    Public Class smsServerSocket
        Public newUDPServer As Net.Sockets.Socket
        Private UDPServer As Net.Sockets.UdpClient
        Private tServer, tNewlog As Threading.Thread
        Public Event DataRecieved(ByVal time As DateTime, ByVal source As String, ByVal data As String)
        Public Event WrongDataRecieved(ByVal source As String, ByVal data As String)
        Public Event SyslogserverStopped()
        Public Event SyslogServerStarted()
        Private SyslogQueue As Queue = New Queue

        ''' <summary>
        ''' Binds a UdpClient to remotePort, attaches the rejection logger and runs the receive loop
        ''' on a new thread that is left in the foreground.
        ''' </summary>
        Public Sub SMSServerStart()
            Try
                UDPServer = New Net.Sockets.UdpClient(remotePort)
                DebugEventlog.WriteEntry("SMSServer Startet", EventLogEntryType.Information)
                AddHandler WrongDataRecieved, AddressOf WrongSysEventHandler
                tServer = New Threading.Thread(AddressOf Me.SMSServer)
                tServer.Start()
            Catch ex As Exception
                If DebugToEventLog Then DebugEventlog.WriteEntry("Error in SmsServerStart " & ex.Message, EventLogEntryType.Error)
            End Try
        End Sub

        ''' <summary>
        ''' Aborts the receive thread, closes the socket, then waits for the thread to finish; it
        ''' needs SMSServerStart to have set tServer and UDPServer.
        ''' </summary>
        Public Sub SMSServerStop()
            tServer.Abort()
            UDPServer.Close()
            tServer.Join()
        End Sub


        ''' <summary>
        ''' Each datagram is decoded as ASCII and raised as DataRecieved only when the text before
        ''' the first colon is numeric; "12345:Hi" passes, while "abc:Hi" or "Hi" raise
        ''' WrongDataRecieved. Exceptions from handlers are discarded so the loop goes on, but one
        ''' from Receive ends it.
        ''' </summary>
        Public Sub SMSServer()
            Try
                While True
                    ' Passed ByRef, so Receive fills in the sender's address, which becomes
                    ' source.
                    Dim RemoteEP As New System.Net.IPEndPoint(Net.IPAddress.Any, remotePort)
                    Dim buffer As Byte() = UDPServer.Receive(RemoteEP)
                    If buffer.Length = 0 Then Continue While
                    Dim data As String = System.Text.Encoding.ASCII.GetString(buffer)
                    If data.Length = 0 Then Continue While
                    Dim time As DateTime = DateTime.Now

                    Dim source = RemoteEP.Address.ToString

                    Dim nIndex As Integer = InStr(data, ":")
                    Try
                        If nIndex > 0 AndAlso IsNumeric(Microsoft.VisualBasic.Left(data, nIndex - 1)) Then
                            RaiseEvent DataRecieved(time, source, data)
                        Else
                            RaiseEvent WrongDataRecieved(source, data)
                        End If
                    Catch ex As Exception
                        ex = Nothing
                    End Try
                End While
            Catch ex As Exception
                If DebugToEventLog Then DebugEventlog.WriteEntry("Error in SMSServer " & ex.Message, EventLogEntryType.Error)
            End Try
        End Sub
        ''' <summary>
        ''' Logs rejected datagrams with the sender address, only when debug logging is on.
        ''' </summary>
        Public Sub WrongSysEventHandler(ByVal source As String, ByVal data As String)
            Try
                If DebugToEventLog Then DebugEventlog.WriteEntry("Error in WrongSysEventHandler : Wrong Data " & source & " data " & data, EventLogEntryType.Error)
            Catch ex As Exception
                If DebugToEventLog Then DebugEventlog.WriteEntry("Error in WrongSysEventHandler " & ex.Message, EventLogEntryType.Error)
            End Try
        End Sub

    End Class

#End Region
