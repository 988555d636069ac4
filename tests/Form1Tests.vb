''' <summary>
''' Each test drives a new Form1 as a user would, on the one UI thread, and hides the forms when it
''' ends. No test closes Form1: its FormClosing ends the whole process.
''' </summary>
<Collection("serial line")>
Public Class Form1Tests
    Implements IClassFixture(Of UiThread), IDisposable

    ''' <summary>
    ''' Shared by every test in the class through IClassFixture, so each new Form1 and every form it
    ''' opens lives on the same message loop.
    ''' </summary>
    Private ReadOnly Ui As UiThread
    ''' <summary>
    ''' The "serial line" collection fixture: Line.Heard returns what reached the far end of the
    ''' near line that Form1 lists.
    ''' </summary>
    Private ReadOnly Line As TestLine
    Private ReadOnly Main As Form1
    ' The stand-ins that stubs/start runs: the modem's line and the remote unit's port.
    Private Const ModemLine = "/dev/ttyUSB0"
    Private Const NetworkPort = 5555

    ''' <summary>
    ''' xUnit passes the class fixture and the collection fixture; Form1 is built and shown inside
    ''' On, so it belongs to the loop thread that serves its later Invoke calls.
    ''' </summary>
    Public Sub New(ui As UiThread, line As TestLine)
        Me.Ui = ui
        Me.Line = line
        Main = ui.On(Function()
                         Dim f As New Form1()
                         f.Show()
                         Return f
                     End Function)
    End Sub

    ''' <summary>
    ''' Hiding rather than closing keeps Form1's FormClosing from running. Form2 and any message box
    ''' are hidden too, so OpenForm2, which only finds a visible Form2, cannot return one left over
    ''' from an earlier test.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Ui.On(Sub()
                  For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                      f.Hide()
                  Next
              End Sub)
    End Sub

    ''' <summary>
    ''' Setting SelectedItem on the UI thread triggers the same change handling as a user's choice,
    ''' which is what makes ComboBox1 appear after a port is picked.
    ''' </summary>
    Private Sub Pick(item As String)
        Ui.On(Sub() Main.ComboBox2.SelectedItem = item)
    End Sub

    ''' <summary>
    ''' PerformClick runs synchronously inside Invoke. Use this only when the click opens no message
    ''' box at once; otherwise the modal box would block this call, and ClickAndAnswer is needed
    ''' instead.
    ''' </summary>
    Private Sub Connect()
        Ui.On(Sub() Main.Button1.PerformClick())
    End Sub

    ''' <summary>
    ''' Form2 shows up only after Form1's connection steps finish, so this polls for up to the
    ''' default 10 s before it reads the form.
    ''' </summary>
    Private Function WaitForForm2() As Form2
        Ui.WaitFor(Function() Ui.OpenForm2() IsNot Nothing, "Form2")
        Return Ui.OpenForm2()
    End Function

    ''' <summary>Waits until the form is back at its start: the port list, Cancel disabled.</summary>
    Private Sub WaitForReset()
        ' All three conditions are read in one On call, so they describe a single UI state rather
        ' than values read at different moments.
        Ui.WaitFor(Function() Not Main.Button2.Enabled AndAlso Main.Label3.Text = "Select Com port" AndAlso Not Main.ComboBox1.Visible, "the form reset")
    End Sub

    ''' <summary>Cancel as a user would; returns the last command that the modem stand-in heard.</summary>
    Private Function Cancel() As String
        Ui.On(Sub() Main.Button2.PerformClick())
        WaitForReset()
        ' The pause lets the last command reach the log after the form has reset. Last throws if
        ' the log file has no lines.
        Thread.Sleep(300)
        Return IO.File.ReadAllLines(Environment.GetEnvironmentVariable("MODEM_LOG")).Last()
    End Function

    ''' <summary>Picks "Use VPN net" and types the IP:Port entry.</summary>
    Private Sub PickVpn(entry As String)
        Pick("Use VPN net")
        Ui.On(Sub() Main.TextBox1.Text = entry)
    End Sub

    ''' <summary>
    ''' method indexes ComboBox1's items in order: 0 local RS, 1 remote CSD, 2 remote GPRS, 3 remote
    ''' VPN. For example, PickMethod(1, "0123456789") picks CSD with a ten-digit number on the modem
    ''' line.
    ''' </summary>
    Private Sub PickMethod(method As Integer, Optional entry As String = "", Optional line As String = ModemLine)
        Pick(line)
        Ui.On(Sub()
                  ' The index is set before the text, because the method decides whether TextBox1
                  ' is shown and what Label2 asks for.
                  Main.ComboBox1.SelectedIndex = method
                  Main.TextBox1.Text = entry
              End Sub)
    End Sub

    ''' <summary>Clicks a button that opens a message box; answers the box and returns its text.</summary>
    Private Function ClickAndAnswer(button As Button) As String
        ' BeginInvoke queues the click on the UI thread and returns at once, so the modal box the
        ' click opens cannot block the test; AnswerMessageBox then finds that box and closes it.
        button.BeginInvoke(New Action(AddressOf button.PerformClick))
        Return Ui.AnswerMessageBox()
    End Function

    ''' <summary>A port on this machine where nothing listens.</summary>
    Private Shared Function ClosedPort() As Integer
        ' Port 0 lets the system choose a free port. Reading the port back and then stopping the
        ' listener leaves a port where connections are refused.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    <Fact>
    Public Sub StartListsThePortsThenVpnAndOffline()
        ' Assert.Equal compares sequences element by element, so the serial port names must come
        ' first in GetPortNames order, followed by the two fixed entries in this order.
        Dim expected = IO.Ports.SerialPort.GetPortNames().Concat({"Use VPN net", "Work offline"})
        Ui.On(Sub()
                  Assert.Equal("SOD_Dialer11", Main.Text)
                  Assert.Equal("Select Com port", Main.Label3.Text)
                  Assert.Equal(expected, Main.ComboBox2.Items.Cast(Of String)())
                  Assert.False(Main.Button1.Enabled)
                  Assert.False(Main.Button2.Enabled)
                  Assert.False(Main.ComboBox1.Visible)
              End Sub)
    End Sub

    <Fact>
    Public Sub PickingAPortOffersTheFourMethods()
        Pick(ModemLine)
        Ui.On(Sub()
                  Assert.Equal("Select Communication Method", Main.Label1.Text)
                  Assert.True(Main.ComboBox1.Visible)
                  Assert.Equal({"Use local RS", "Use remote CSD", "Use remote GPRS", "Use remote VPN"}, Main.ComboBox1.Items.Cast(Of String)())
                  ' Each index change is followed by checks of its effect: 0 hides the entry box
                  ' and enables Connect, 1 asks for a dial number, and 2 and 3 ask for IP:Port.
                  Main.ComboBox1.SelectedIndex = 0
                  Assert.False(Main.TextBox1.Visible)
                  Assert.True(Main.Button1.Enabled)
                  Main.ComboBox1.SelectedIndex = 1
                  Assert.Equal("Enter Dial number", Main.Label2.Text)
                  Assert.True(Main.TextBox1.Visible)
                  Main.ComboBox1.SelectedIndex = 2
                  Assert.Equal("Enter IP:Port", Main.Label2.Text)
                  Main.ComboBox1.SelectedIndex = 3
                  Assert.Equal("Enter IP:Port", Main.Label2.Text)
              End Sub)
    End Sub

    <Fact>
    Public Sub WorkOfflineOpensForm2WithNoLink()
        Pick("Work offline")
        Connect()
        Dim second = WaitForForm2()
        ' Offline gets kind 4, one past the four methods numbered 0 to 3, and passes no link
        ' object in Tag.
        Assert.Equal(CUShort(4), second.ConnectionType)
        Assert.Null(second.Tag)
    End Sub

    <Fact>
    Public Sub LocalRsProbesWithTsAndOpensForm2()
        PickMethod(0)
        Connect()
        Dim second = WaitForForm2()
        Assert.Equal(CUShort(0), second.ConnectionType)
        ' For the local method, Tag carries the RS232 object that holds the line.
        Assert.IsType(Of RS232)(second.Tag)
        ' The probe sent on the line is TS, and the test expects Cancel to send nothing after it.
        Assert.Equal("TS", Cancel())
    End Sub

    ''' <summary>
    ''' The method index is also the expected ConnectionType. Each row pairs an entry with the
    ''' command the modem must hear last: ATH after a CSD dial, AT+CIPSHUT after a GPRS link.
    ''' </summary>
    <Theory>
    <InlineData(1, "0123456789", "ATH")>
    <InlineData(2, "127.0.0.1:5555", "AT+CIPSHUT")>
    Public Sub ModemConnectsThenCancelHangsUp(method As Integer, entry As String, hangUp As String)
        PickMethod(method, entry)
        Connect()
        Assert.Equal(CUShort(method), WaitForForm2().ConnectionType)
        Assert.Equal(hangUp, Cancel())
    End Sub

    <Fact>
    Public Sub VpnProbesTheUnitThenCancelAborts()
        PickVpn("127.0.0.1:" & NetworkPort)
        Connect()
        Dim second = WaitForForm2()
        Assert.Equal(CUShort(3), second.ConnectionType)
        ' For VPN, Tag carries the connected socket rather than an RS232 object.
        Assert.IsType(Of Net.Sockets.Socket)(second.Tag)
        Assert.Equal("User abort", ClickAndAnswer(Main.Button2))
    End Sub

    <Fact>
    Public Sub LocalRsWithNoReplyResendsThreeTimesThenGivesUp()
        ' After a refused VPN attempt: its 30 s timeout must not carry over to the local probe.
        PickVpn("127.0.0.1:" & ClosedPort())
        Connect()
        ' With Connect, the click returns before the refusal is reported, so the box is answered
        ' afterwards rather than through ClickAndAnswer.
        Assert.Equal("Can't connect to IP", Ui.AnswerMessageBox())
        WaitForReset()
        PickMethod(0, line:=TestLine.Near)
        Connect()
        Assert.Equal("No answer from modem", Ui.AnswerMessageBox())
        ' Nothing answers on the near line, so the far end hears the TS probe followed by three
        ' bare CR LF resends: four vbCrLf in all.
        Assert.Equal("TS" & vbCrLf & vbCrLf & vbCrLf & vbCrLf, Line.Heard())
        WaitForReset()
    End Sub

    <Fact>
    Public Sub CancelWhileTheLocalProbeWaitsEndsItQuietly()
        PickMethod(0, line:=TestLine.Near)
        Connect()
        Ui.On(Sub() Main.Button2.PerformClick())
        WaitForReset()
        ' The pause gives any leftover probe timer time to fire. The checks then require no
        ' message box and nothing heard beyond the first TS and CR LF.
        Thread.Sleep(2500)
        Assert.Null(Ui.OpenMessageBox())
        Assert.Equal("TS" & vbCrLf, Line.Heard())
    End Sub

    <Fact>
    Public Sub VpnCancelBeforeTheUnitRepliesAborts()
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        PickVpn("127.0.0.1:" & CType(listener.LocalEndpoint, Net.IPEndPoint).Port)
        Connect()
        ' AcceptSocket blocks only the test thread. Form1 connects from the UI thread, so the two
        ' do not wait on each other.
        Dim unit = listener.AcceptSocket()
        Dim buffer(99) As Byte
        ' The 100-byte buffer takes the whole framed probe in one Receive: <MyCommand>, then TS
        ' and CR LF.
        Assert.Equal("<MyCommand>TS" & vbCrLf, Text.Encoding.ASCII.GetString(buffer, 0, unit.Receive(buffer)))
        ' The unit has the probe before its receive starts; a user's Cancel comes after that.
        Thread.Sleep(500)
        ' Closing the socket ends the pending receive, which must not end the program.
        Assert.Equal("User abort", ClickAndAnswer(Main.Button2))
        WaitForReset()
        ' This pause lets the ended receive finish while the test is still running, before the
        ' listener is stopped.
        Thread.Sleep(500)
        listener.Stop()
    End Sub

    <Fact>
    Public Sub CsdNeedsATenDigitNumber()
        ' The entry has ten characters, but one of them is not a digit, so the check must look at
        ' the content and not only the length.
        PickMethod(1, "01234x6789")
        Assert.Equal("Check the tel. number", ClickAndAnswer(Main.Button1))
    End Sub

    <Fact>
    Public Sub IpAndPortEntryIsChecked()
        PickMethod(2)
        ' Each pair gives an entry and its expected message. "127.0.0:80" has three octets; "8a"
        ' is not a number; 99999999999 exceeds Int32.MaxValue; -1 is below range. A non-numeric
        ' port gets "Check port number", while an out-of-range port gets "Check the Port number".
        For Each check In {({"127.0.0:80", "Check the IP number"}), ({"127.0.0.1:8a", "Check port number"}), ({"127.0.0.1:99999999999", "Check the Port number"}), ({"127.0.0.1:-1", "Check the Port number"})}
            Ui.On(Sub() Main.TextBox1.Text = check(0))
            Assert.Equal(check(1), ClickAndAnswer(Main.Button1))
        Next
    End Sub

    <Fact>
    Public Sub VpnReportsARefusedOrUnparsableAddress()
        PickVpn("127.0.0.1:" & ClosedPort())
        Connect()
        Assert.Equal("Can't connect to IP", Ui.AnswerMessageBox())
        WaitForReset()
        ' An octet of 300 fails inside the click itself, before any connect attempt, so
        ' ClickAndAnswer is needed here where the refused case used Connect.
        PickVpn("127.0.0.300:80")
        Assert.Equal("Can't open connection ", ClickAndAnswer(Main.Button1))
    End Sub
End Class
