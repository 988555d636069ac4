''' <summary>
''' The message loop the program's own UI thread would run, so Form1's Me.Invoke from its timers,
''' serial port and sockets is served. Tests act on the forms only through On.
''' </summary>
Public Class UiThread
    Private ReadOnly Host As Control

    Public Sub New()
        Dim ready As New ManualResetEvent(False)
        Dim made As Control = Nothing
        Dim loopThread As New Thread(Sub()
                                         made = New Control()
                                         made.CreateControl()
                                         ready.Set()
                                         Application.Run()
                                     End Sub)
        loopThread.IsBackground = True
        loopThread.SetApartmentState(ApartmentState.STA)
        loopThread.Start()
        ready.WaitOne()
        Host = made
    End Sub

    Public Function [On](Of T)(work As Func(Of T)) As T
        Return CType(Host.Invoke(work), T)
    End Function

    Public Sub [On](work As Action)
        Host.Invoke(work)
    End Sub

    ''' <summary>Polls on the UI thread until the condition holds, or fails after the timeout.</summary>
    Public Sub WaitFor(condition As Func(Of Boolean), what As String, Optional seconds As Integer = 10)
        Dim deadline = DateTime.Now.AddSeconds(seconds)
        Do Until [On](condition)
            If DateTime.Now > deadline Then Throw New TimeoutException(what)
            Thread.Sleep(50)
        Loop
    End Sub

    Public Function OpenMessageBox() As Form
        Return [On](Function() Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.GetType().Name = "MessageBoxForm"))
    End Function

    Public Function OpenForm2() As Form2
        Return [On](Function() Application.OpenForms.OfType(Of Form2)().FirstOrDefault(Function(f) f.Visible))
    End Function

    ''' <summary>
    ''' Waits for the message box that the form opened, then presses its OK button as a user would.
    ''' Returns the text it showed.
    ''' </summary>
    Public Function AnswerMessageBox() As String
        Dim box As Form = Nothing
        WaitFor(Function()
                    box = OpenMessageBox()
                    Return box IsNot Nothing
                End Function, "a message box")
        Dim text = [On](Function() CStr(box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box)))
        Host.BeginInvoke(New Action(Sub() box.Controls.OfType(Of Button)().First(Function(b) b.Text = "OK").PerformClick()))
        WaitFor(Function() Not Application.OpenForms.Cast(Of Form)().Contains(box), "the message box closed")
        Return text
    End Function
End Class
