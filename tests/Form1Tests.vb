''' <summary>
''' Each test drives a new Form1 as a user would, on the one UI thread, and hides the forms when it
''' ends. No test closes Form1: its FormClosing ends the whole process.
''' </summary>
Public Class Form1Tests
    Implements IClassFixture(Of UiThread), IDisposable

    Private ReadOnly Ui As UiThread
    Private ReadOnly Main As Form1

    Public Sub New(ui As UiThread)
        Me.Ui = ui
        Main = ui.On(Function()
                         Dim f As New Form1()
                         f.Show()
                         Return f
                     End Function)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Ui.On(Sub()
                  For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                      f.Hide()
                  Next
              End Sub)
    End Sub

    Private Sub Pick(item As String)
        Ui.On(Sub() Main.ComboBox2.SelectedItem = item)
    End Sub

    Private Sub Connect()
        Ui.On(Sub() Main.Button1.PerformClick())
    End Sub

    Private Function WaitForForm2() As Form2
        Ui.WaitFor(Function() Ui.OpenForm2() IsNot Nothing, "Form2")
        Return Ui.OpenForm2()
    End Function

    <Fact>
    Public Sub StartListsThePortsThenVpnAndOffline()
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
        Pick(IO.Ports.SerialPort.GetPortNames().First())
        Ui.On(Sub()
                  Assert.Equal("Select Communication Method", Main.Label1.Text)
                  Assert.True(Main.ComboBox1.Visible)
                  Assert.Equal({"Use local RS", "Use remote CSD", "Use remote GPRS", "Use remote VPN"}, Main.ComboBox1.Items.Cast(Of String)())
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
        Assert.Equal(CUShort(4), second.ConnectionType)
        Assert.Null(second.Tag)
    End Sub
End Class
