' Drives the connection dialog that reaches a device over a local COM link, a modem dial-up, a
' modem TCP session or a direct TCP socket, or works offline, and then hands the open link to
' Form2. Beggining resets the controls and lists the ports, and the two combo boxes set ConnType,
' which every later step branches on. Button1 validates the input and either sends the first
' command or starts the socket connect. Replies arriving in MyComDataReceived advance Index until
' a success value opens Form2. F1Timer is one-shot and shared by every path as both reply timeout
' and resend clock, so each step stops it before rearming it, and a tick that is not a resend ends
' in NoAnswer.
Imports System.Timers
Imports System.Threading
Imports System.Net.Sockets
Imports System.Net

Partial Public Class Form1
    Dim MyForm2 As New Form2
    Private WithEvents MyCom As New RS232
    Private WithEvents MyNET As New MyNETClient
    Private client As Socket
    Private port As UShort
    Private IP As String
    Private MyBaudRate As UInteger
    ''' <summary>
    ''' 0 is the local COM probe, 1 modem dial, 2 modem TCP session, 3 direct TCP socket and 4
    ''' offline; only the two combo box handlers set it.
    ''' </summary>
    Private ConnType As UShort
    ''' <summary>
    ''' Separators the address check looks for: three dots, then a colon.
    ''' </summary>
    Const NUMax As UShort = 4
    ''' <summary>
    ''' Step reached in the modem reply sequence; Beggining and NoAnswer reset it to 0.
    ''' </summary>
    Dim Index As UShort = 0
    Dim NU() As String
    ''' <summary>
    ''' Set just before ErrorHandle is invoked, and ErrorHandle shows it.
    ''' </summary>
    Dim ErrorMsg As String = ""
    ''' <summary>
    ''' Counts the CRLF resends the timer makes for the local probe.
    ''' </summary>
    Dim MyFlag As UShort = 0
    Private WithEvents F1Timer As New System.Timers.Timer

    Private Sub Form1_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        ' One-shot, so each Start yields a single tick, and the tick handler must call Start again
        ' to resend.
        F1Timer.AutoReset = False
        F1Timer.Interval = 500
        Beggining()
        Exit Sub
    End Sub

    Private Sub Button1_Click(sender As System.Object, e As System.EventArgs) Handles Button1.Click
        Select Case ConnType
            Case 1
                ' "0123456789" passes; "+12345" is numeric but shorter than 10 characters, so it
                ' is refused.
                If Not IsNumeric(TextBox1.Text) Or Len(TextBox1.Text) < 10 Then
                    If MessageBox.Show("Check the tel. number") = DialogResult.OK Then
                        TextBox1.Focus()
                        Exit Sub
                    End If
                End If
            Case 2, 3
                Dim lindex As UShort = 1
                Dim pindex As UInt16
                Dim v As String
                For i As Integer = 1 To NUMax
                    Dim y As UShort
                    If i < NUMax Then
                        y = InStr(lindex, TextBox1.Text, ".")
                    Else
                        y = InStr(lindex, TextBox1.Text, ":")
                    End If
                    If y = 0 Then
                        If MessageBox.Show("Check the IP number") = DialogResult.OK Then
                            TextBox1.Focus()
                            Exit Sub
                        End If
                    End If
                    lindex = y + 1
                Next
                pindex = InStr(TextBox1.Text, ":")
                IP = Mid(TextBox1.Text, 1, (pindex - 1))
                v = Mid(TextBox1.Text, (pindex + 1))
                If Not IsNumeric(v) Then
                    If MessageBox.Show("Check port number") = DialogResult.OK Then
                        TextBox1.Focus()
                        Exit Sub
                    End If
                End If
                If Len(v) = 0 Then
                    If MessageBox.Show("Check the Port number") = DialogResult.OK Then
                        TextBox1.Focus()
                        Exit Sub
                    End If
                ElseIf Not IsNumeric(v) Or CDbl(v) > 65535 Or CDbl(v) < 0 Then
                    If MessageBox.Show("Check the Port number") = DialogResult.OK Then
                        TextBox1.Focus()
                        Exit Sub
                    End If
                End If
                port = CUShort(v)
            Case 4
                GoToForm2()
                Exit Sub
        End Select
        Label4.Text = "Connecting..."
        Button1.Enabled = False
        Try
            If ConnType = 3 Then
                Dim remoteEndPoint As New IPEndPoint(IPAddress.Parse(IP), port)

                client = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                ' Started before the connect, whose callback stops it even when it ends at once. The
                ' first tick for a TCP connect comes after 30 s rather than 500 ms.
                F1Timer.Interval = 30000 'Time out for connecting
                F1Timer.Start()
                ' ConnectCallback runs on another thread when the connect finishes or fails.
                client.BeginConnect(remoteEndPoint, AddressOf ConnectCallback, client)
            Else
                ' If the port fails to open, the Catch reruns Form1_Load to reset the dialog.
                MyCom.PortOpen(ComboBox2.SelectedItem, MyBaudRate)
                MyCom.IN_BUFF = False
                MyCom.Direction = False
                ' A CSD, GPRS or VPN attempt leaves a longer interval; the first reply gets 500 ms.
                F1Timer.Interval = 500
                If ConnType = 0 Then
                    ' The local link is probed with TS directly; modem paths start with ATE0, and
                    ' the reply to it drives the steps in MyComDataReceived.
                    MyCom.SendMessage("TS" & vbCrLf)
                Else
                    MyCom.SendMessage("ATE0" & vbCrLf)
                End If
                F1Timer.Start()
            End If
            ' Disconnect is enabled only after an attempt has started without throwing.
            Button2.Enabled = True
        Catch ex As Exception
            If MessageBox.Show("Can't open connection ", "Error!") = DialogResult.OK Then
                Me.Invoke(New EventHandler(AddressOf Form1_Load))
            End If
        End Try
        Exit Sub
    End Sub

    Private Sub Button2_Click(sender As System.Object, e As System.EventArgs) Handles Button2.Click
        ' The attempt ends here, so no pending tick may resend or report no answer.
        F1Timer.Stop()
        Try
            Select Case ConnType
                Case 1
                    MyCom.SendMessage("ATH" + vbCrLf)
                Case 2
                    MyCom.SendMessage("AT+CIPSHUT" & vbCrLf)
                Case 3
                    ' For the socket, ErrorHandle shows the abort, closes the socket and the MyNET
                    ' receive thread, and resets; Beggining then runs again below.
                    ErrorMsg = "User abort"
                    client.Close()
                    Me.Invoke(New EventHandler(AddressOf ErrorHandle))
            End Select
            MyCom.PortClose()
            Me.Invoke(New EventHandler(AddressOf Beggining))
        Catch ex As Exception
            ' Any failure shows the exception, tries once more to close the port and closes the
            ' form; an exception from that second close propagates.
            If MessageBox.Show(ex.ToString, "Com Port Error") = DialogResult.OK Then
                Try
                    MyCom.PortClose()
                Catch exe As Exception
                    Throw exe
                End Try
                Me.Close()
            End If
        End Try
        Exit Sub
    End Sub

    Private Sub ComboBox1_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles ComboBox1.SelectedIndexChanged
        ' Index 0 is the local link at 115200 baud, 1 is dial-up at 9600, 2 is the modem TCP
        ' session, and any higher index is the direct socket.
        If ComboBox1.SelectedIndex = 0 Then
            Button1.Enabled = True
            TextBox1.Visible = False
            TextBox1.Enabled = False
            ComboBox2.Enabled = True
            ComboBox2.Visible = True
            MyBaudRate = 115200
            ConnType = 0
            NU = {"TS"}
            Exit Sub
        End If
        If ComboBox1.SelectedIndex = 1 Then
            Button1.Enabled = False
            TextBox1.Visible = True
            TextBox1.Enabled = True
            TextBox1.Text = ""
            ComboBox2.Enabled = True
            ComboBox2.Visible = True
            Label2.Text = "Enter Dial number"
            MyBaudRate = 9600
            ConnType = 1
            Exit Sub
        End If
        Button1.Enabled = False
        TextBox1.Visible = True
        TextBox1.Enabled = True
        TextBox1.Text = ""
        ComboBox2.Enabled = True
        ComboBox2.Visible = True
        Label2.Text = "Enter IP:Port"
        MyBaudRate = 9600
        If ComboBox1.SelectedIndex = 2 Then
            ConnType = 2
        Else
            ConnType = 3
        End If
        Exit Sub
    End Sub

    Private Sub ComboBox2_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles ComboBox2.SelectedIndexChanged
        Label2.Text = ""
        Button1.Enabled = False
        TextBox1.Visible = False
        TextBox1.Enabled = False
        ComboBox1.Enabled = True
        ComboBox1.Visible = True
        ComboBox2.Enabled = True
        ComboBox2.Visible = True
        ' These two entries are the fixed ones Beggining appends after the port names; any other
        ' item is a port name and unlocks ComboBox1 for choosing the method.
        If ComboBox2.SelectedItem = "Use VPN net" Then
            Button1.Enabled = False
            TextBox1.Visible = True
            TextBox1.Enabled = True
            ComboBox1.Enabled = False
            ComboBox1.Visible = False
            ComboBox2.Enabled = True
            ComboBox2.Visible = True
            Label2.Text = "Enter IP:Port"
            ConnType = 3
        Else
            If ComboBox2.SelectedItem = "Work offline" Then
                Button1.Enabled = True
                TextBox1.Visible = False
                TextBox1.Enabled = False
                ComboBox1.Enabled = False
                ComboBox1.Visible = False
                ComboBox2.Enabled = True
                ComboBox2.Visible = True
                ConnType = 4
            Else
                Label1.Text = "Select Communication Method"
            End If
        End If
        Exit Sub
    End Sub

    Private Sub TextBox1_TextChanged(sender As System.Object, e As System.EventArgs) Handles TextBox1.TextChanged
        ' Enables Connect from 10 characters on; shorter text does not disable it again, so
        ' Button1_Click still validates.
        If TextBox1.TextLength > 9 Then
            Button1.Enabled = True
        End If
        Exit Sub
    End Sub

    ''' <summary>
    ''' Handles events from both the serial and the network reader. The codes 1, 5 and 10 come from
    ''' those classes. The local and socket paths finish on value 10 when the text contains TS.
    ''' </summary>
    Private Sub MyComDataReceived(value As Short, RcvMsg As String) Handles MyCom.NewDataReceived1, MyNET.NewDataReceived1
        If (ConnType = 0 Or ConnType = 3) And value = 10 And
           InStr(RcvMsg, "TS") > 0 Then
            F1Timer.Stop()
            Me.Invoke(New EventHandler(AddressOf GoToForm2))
        End If

        ' Dial: step 0 waits for value 1 after ATE0 and then dials with a 30 s timeout; step 1
        ' opens Form2 on value 5.
        If ConnType = 1 Then
            Select Case Index
                Case 0
                    If value = 1 Then
                        Index += 1
                        F1Timer.Stop()
                        Thread.Sleep(50)
                        Try
                            MyCom.SendMessage("ATD" + TextBox1.Text + vbCrLf)
                            F1Timer.Interval = 30000 ' Time out for connecting is 30 seconds
                            F1Timer.Start()
                        Catch ex As Exception
                            ErrorMsg = "COM Port problem"
                            Me.Invoke(New EventHandler(AddressOf ErrorHandle))
                            Exit Sub
                        End Try
                    End If
                Case 1
                    If value = 5 Then
                        F1Timer.Stop()
                        Me.Invoke(New EventHandler(AddressOf GoToForm2))
                    End If
            End Select
        End If

        ' Modem TCP: step 0 answers value 1 by sending CIPSTART with a 300 ms timer, step 1 waits
        ' for another value 1 and then allows 30 s, and step 2 opens Form2 on value 5.
        If ConnType = 2 Then
            Dim Mystring As String = ""
            Select Case Index
                Case 0
                    If value = 1 Then
                        F1Timer.Stop()
                        Thread.Sleep(50)
                        Index += 1
                        Mystring = "AT+CIPSTART=" & Chr(34) & "TCP" & Chr(34) & "," & Chr(34) _
                        & IP & Chr(34) & "," & port.ToString
                        Try
                            MyCom.SendMessage(Mystring + vbCrLf)
                            F1Timer.Interval = 300
                            F1Timer.Start()
                        Catch ex As Exception
                            ErrorMsg = "COM Port problem"
                            Me.Invoke(New EventHandler(AddressOf ErrorHandle))
                            Exit Sub
                        End Try
                    End If
                Case 1
                    If value = 1 Then
                        F1Timer.Stop()
                        Index += 1
                        F1Timer.Interval = 30000
                        F1Timer.Start()
                    End If
                Case 2
                    If value = 5 Then
                        F1Timer.Stop()
                        Me.Invoke(New EventHandler(AddressOf GoToForm2))
                    End If
            End Select
        End If
        Exit Sub
    End Sub

    Private Sub ConnectCallback(ByVal ar As IAsyncResult)
        ' Stopping the timer here ends the 30 s connect timeout on success and failure alike.
        MyNET.Direction = False
        F1Timer.Stop()
        Try
            ' EndConnect throws when the connect was refused or failed, which sends control to the
            ' Catch.
            client.EndConnect(ar)
            ' The reply to this probe comes back through MyNET into MyComDataReceived, which opens
            ' Form2 on value 10.
            MyNET.SendReceive(client, "<MyCommand>TS" & vbCrLf)
        Catch
            ErrorMsg = "Can't connect to IP"
            client.Close()
            Me.Invoke(New EventHandler(AddressOf ErrorHandle))
            Exit Sub
        End Try
        Exit Sub
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread, so UI work goes through Me.Invoke. For ConnType 0 each tick
    ''' resends a bare CRLF and rearms the one-shot timer. With the 500 ms interval from Connect, that
    ''' is three resends and a fourth tick, about 2 s, before NoAnswer.
    ''' </summary>
    Private Sub MyTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles F1Timer.Elapsed
        If ConnType = 0 And MyFlag < 3 Then
            Try
                Thread.Sleep(20)
                MyCom.SendMessage(vbCrLf)
                MyFlag += 1
                F1Timer.Start()
            Catch exe As Exception
                Me.Invoke(New EventHandler(AddressOf NoAnswer))
            End Try
            Exit Sub
        End If
        ' Any tick on the other paths, or the fourth tick on the local path, ends the attempt; the
        ' counter is cleared first.
        MyFlag = 0
        Me.Invoke(New EventHandler(AddressOf NoAnswer))
        Exit Sub
    End Sub

    Private Sub NoAnswer()
        MessageBox.Show("No answer from modem")
        ' Back to step 0, so the next attempt starts the reply sequence from the beginning.
        Index = 0
        Beggining()
        Exit Sub
    End Sub

    Private Sub GoToForm2()
        MyForm2.ConnectionType = ConnType
        ' Form2 gets the RS232 object for the COM paths; types 3 and 4 both get the client field
        ' as it stands.
        If ConnType < 3 Then
            MyForm2.Tag = MyCom
        Else
            MyForm2.Tag = client
        End If
        MyForm2.Show()
        MyForm2.Focus()
        Exit Sub
    End Sub

    Private Sub ErrorHandle()
        If MessageBox.Show(ErrorMsg) = DialogResult.OK Then

            Try
                ' Closes whichever link the type uses; close errors are swallowed so the reset
                ' below still runs.
                If ConnType < 3 Then
                    MyCom.PortClose()
                Else
                    If ConnType = 3 Then
                        client.Close()
                        MyNET.NetClose() 'Close Receive Thread
                    End If
                End If
            Catch ex As Exception

            End Try
            Me.Invoke(New EventHandler(AddressOf Beggining))
        End If
        Exit Sub
    End Sub

    Private Sub Beggining()
        ' Closes a port left open by an earlier attempt before the port list is rebuilt.
        If MyCom.MySerialPort.IsOpen Then
            MyCom.PortClose()
        End If
        MyCom.Direction = False
        MyNET.Direction = False
        Index = 0
        ' The next local probe gets its full three resends.
        MyFlag = 0
        Label1.Text = ""
        Label2.Text = ""
        Button1.Enabled = False
        Button2.Enabled = False
        TextBox1.Visible = False
        TextBox1.Enabled = False
        ComboBox1.Enabled = False
        ComboBox1.Visible = False
        ComboBox2.Enabled = True
        ComboBox2.Visible = True
        ' Rebuilds the list from the ports present now, followed by the two fixed choices that
        ' ComboBox2_SelectedIndexChanged matches by text.
        ComboBox2.Items.Clear()
        Label4.Text = ""
        For Each PortString As String In IO.Ports.SerialPort.GetPortNames()
            ComboBox2.Items.Add(PortString)
        Next PortString
        ComboBox2.Items.Add("Use VPN net")
        ComboBox2.Items.Add("Work offline")
        Label3.Text = "Select Com port"
        ComboBox2.Select()
        Exit Sub
    End Sub

    Private Sub Form1_FormClosing(sender As System.Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Closes the port, then End stops the whole application, not only this form.
        If MyCom.MySerialPort.IsOpen Then
            MyCom.PortClose()
        End If
        End
        Exit Sub
    End Sub
End Class
