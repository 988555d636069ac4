Imports System.Net
Imports System.Net.Sockets

Public Class MyNETClientTests
    ''' <summary>
    ''' WithEvents lets the Handles clause below receive NewDataReceived1.
    ''' </summary>
    Private WithEvents Net As New MyNETClient
    ''' <summary>
    ''' The event may be raised off the test thread; the blocking queue hands each event over, and
    ''' TryTake waits up to 5 s.
    ''' </summary>
    Private ReadOnly Received As New Concurrent.BlockingCollection(Of Tuple(Of Short, String))

    Private Sub Net_NewDataReceived1(value As Short, Msg As String) Handles Net.NewDataReceived1
        Received.Add(Tuple.Create(value, Msg))
    End Sub

    <Fact>
    Public Sub SendReceiveClassifiesEachReplyThenNetCloseShutsTheSocket()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim client As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        client.Connect(CType(listener.LocalEndpoint, IPEndPoint))
        Dim unit = listener.AcceptSocket()
        Dim buffer(99) As Byte
        Dim replies = {"OK", "SHUT OK", "CONNECT OK", "CONNECT 9600", "BUSY", "NO CARRIER", "ERROR", "RING", "+CLIP: 1", "CLOSED", "HELLO"}
        ' codes(i) is the value expected for replies(i): OK and SHUT OK give 1, both CONNECT
        ' replies give 5, BUSY, NO CARRIER, ERROR and CLOSED give 0, RING gives 3, +CLIP gives 4,
        ' and HELLO gives 10.
        Dim codes As Short() = {1, 1, 5, 5, 0, 0, 0, 3, 4, 0, 10}
        Dim got As Tuple(Of Short, String) = Nothing
        For i = 0 To replies.Length - 1
            Net.SendReceive(client, "AT" & vbCrLf)
            Assert.Equal("AT" & vbCrLf, Text.Encoding.ASCII.GetString(buffer, 0, unit.Receive(buffer)))
            unit.Send(Text.Encoding.ASCII.GetBytes(replies(i)))
            Assert.True(Received.TryTake(got, 5000), "no event for " & replies(i))
            Assert.Equal(Tuple.Create(codes(i), replies(i)), got)
        Next
        ' A reply whose first byte comes alone is read on until it can be classified.
        Net.SendReceive(client, "AT" & vbCrLf)
        unit.Receive(buffer)
        unit.Send(Text.Encoding.ASCII.GetBytes("O"))
        ' The pause sends "O" and "K" as separate segments, so the first read sees only "O".
        Thread.Sleep(300)
        unit.Send(Text.Encoding.ASCII.GetBytes("K"))
        Assert.True(Received.TryTake(got, 5000), "no event for a split OK")
        Assert.Equal(Tuple.Create(1S, "OK"), got)
        Net.NetClose()
        ' A Receive that returns 0 means the peer has shut the connection, which shows that
        ' NetClose closed the client socket.
        Assert.Equal(0, unit.Receive(buffer))
    End Sub
End Class
