<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A second serial line for the tests, where the test plays the far end: a socat pty pair whose near
''' end is linked at /dev/ttyUSB1, so Form1 lists it, and whose far end is opened here.
''' </summary>
Public Class TestLine
    Implements IDisposable

    Public Const Near = "/dev/ttyUSB1"
    Public ReadOnly Far As New IO.Ports.SerialPort(IO.Path.Combine(IO.Path.GetTempPath(), "SOD_Dialer1-far"))
    Private ReadOnly Socat As Process

    Public Sub New()
        Socat = Process.Start("socat", "pty,raw,echo=0,link=" & Near & " pty,raw,echo=0,link=" & Far.PortName)
        Do Until IO.File.Exists(Near) AndAlso IO.File.Exists(Far.PortName)
            Thread.Sleep(50)
        Loop
        Far.Open()
    End Sub

    ''' <summary>Waits a little, then returns what the far end received.</summary>
    Public Function Heard(Optional milliseconds As Integer = 300) As String
        Thread.Sleep(milliseconds)
        Return Far.ReadExisting()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Far.Close()
        Socat.Kill()
        IO.File.Delete(Near)
        IO.File.Delete(Far.PortName)
    End Sub
End Class

<CollectionDefinition("serial line")>
Public Class SerialLineCollection
    Implements ICollectionFixture(Of TestLine)
End Class
