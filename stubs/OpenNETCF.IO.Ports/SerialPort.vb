' Stand-in for the OpenNETCF.IO.Ports serial-port library, which no registry serves.
' It holds only what SMSServer uses, and does the real I/O on the port's device file
' (a tty such as /dev/ttyUSB0, or a pseudo-terminal); the line settings are kept, not applied.

Public Enum Parity
    None
End Enum

Public Enum StopBits
    One
End Enum

Public Enum Handshake
    XOnXOff
End Enum

Public Class SerialReceivedEventArgs
    Inherits EventArgs
End Class

Public Class SerialErrorEventArgs
    Inherits EventArgs
End Class

Public Delegate Sub SerialReceivedEventHandler(ByVal sender As Object, ByVal e As SerialReceivedEventArgs)
Public Delegate Sub SerialErrorEventHandler(ByVal sender As Object, ByVal e As SerialErrorEventArgs)

Public Class SerialPort
    Private portName As String
    Private reader, writer As FileStream
    Private received As New StringBuilder

    Public BaudRate, DataBits As Integer
    Public Parity As Parity
    Public StopBits As StopBits
    Public Handshake As Handshake
    Public RtsEnable, DtrEnable As Boolean

    Public Event ReceivedEvent As SerialReceivedEventHandler
    Public Event ErrorEvent As SerialErrorEventHandler

    Public Sub New(ByVal portName As String)
        Me.portName = portName
    End Sub

    Public Sub Open()
        reader = New FileStream(portName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1)
        writer = New FileStream(portName, FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1)
        Dim readThread As New Thread(AddressOf ReadPort)
        readThread.IsBackground = True
        readThread.Start()
    End Sub

    ' Keeps what arrives for ReadExisting until the stream ends or a read fails.
    Private Sub ReadPort()
        Dim data(1023) As Byte
        Try
            Do
                Dim count As Integer = reader.Read(data, 0, data.Length)
                If count = 0 Then Exit Do
                SyncLock received
                    received.Append(Encoding.ASCII.GetString(data, 0, count))
                End SyncLock
                RaiseEvent ReceivedEvent(Me, New SerialReceivedEventArgs)
            Loop
        Catch ex As Exception
            RaiseEvent ErrorEvent(Me, New SerialErrorEventArgs)
        End Try
    End Sub

    Public Function ReadExisting() As String
        SyncLock received
            ReadExisting = received.ToString()
            received.Length = 0
        End SyncLock
    End Function

    Public Sub WriteLine(ByVal text As String)
        Dim data As Byte() = Encoding.ASCII.GetBytes(text & vbCrLf)
        writer.Write(data, 0, data.Length)
        writer.Flush()
    End Sub

    Public Sub DiscardInBuffer()
        SyncLock received
            received.Length = 0
        End SyncLock
    End Sub

    Public Sub DiscardOutBuffer()
        writer.Flush()
    End Sub

    Public Sub Close()
        writer.Close()
        reader.Close()
    End Sub
End Class
