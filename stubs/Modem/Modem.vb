' Stand-in for the GSM modem that SMSServer drives, which this machine lacks.
' It reads AT commands on standard input and answers on standard output, so that socat
' can give it a pseudo-terminal:
'   socat pty,raw,echo=0,link=/tmp/ttyModem EXEC:"mono Modem.exe 1234"
' The argument is the SIM's PIN; with none, no PIN is asked. Each SMS that it takes is
' written as "SMS to number: text" on standard error; a number that is not digits, after an
' optional "+", is refused with ERROR. It ends when its input closes.
Module Modem
    Private pin As String
    Private pinGiven As Boolean
    Private sent As Integer

    Sub Main(ByVal args() As String)
        pin = If(args.Length > 0, args(0), "")
        Dim line As New System.Text.StringBuilder
        Dim number As String = Nothing
        Do
            Dim c As Integer = Console.In.Read()
            If c < 0 Then Exit Do
            If number IsNot Nothing Then
                If c = 26 Then
                    sent += 1
                    Console.Error.WriteLine("SMS to " & number & ": " & line.ToString().Trim())
                    Answer("+CMGS: " & sent & vbCrLf & "OK" & vbCrLf)
                    number = Nothing
                    line.Length = 0
                Else
                    line.Append(ChrW(c))
                End If
            ElseIf c = 13 OrElse c = 10 Then
                If line.Length > 0 Then number = Execute(line.ToString())
                line.Length = 0
            Else
                line.Append(ChrW(c))
            End If
        Loop
    End Sub

    ' Answers a command; gives the number of an SMS whose text comes next.
    Private Function Execute(ByVal command As String) As String
        If command = "AT" OrElse command = "AT+CMGF=1" Then
            Answer("OK" & vbCrLf)
        ElseIf command = "AT+CPIN?" Then
            Answer(If(pin = "" OrElse pinGiven, "+CPIN: READY", "+CPIN: SIM PIN") & vbCrLf & "OK" & vbCrLf)
        ElseIf command = "AT+CPIN=""" & pin & """" Then
            pinGiven = True
            Answer("OK" & vbCrLf)
        ElseIf command.StartsWith("AT+CMGS=""") AndAlso command.EndsWith("""") AndAlso command.Length > 10 AndAlso Not command.Substring(9, command.Length - 10).TrimStart("+"c) Like "*[!0-9]*" Then
            Answer("> ")
            Return command.Substring(9, command.Length - 10)
        Else
            Answer("ERROR" & vbCrLf)
        End If
        Return Nothing
    End Function

    ' Like a modem, it takes a moment before it answers.
    Private Sub Answer(ByVal text As String)
        Threading.Thread.Sleep(100)
        Console.Out.Write(text)
        Console.Out.Flush()
    End Sub
End Module
