''' <summary>
''' Drives RS232 against the near end of the test serial line, while the test writes replies from
''' the far end and checks the events that come back. Each event is queued with 1 or 2 to mark
''' whether NewDataReceived1 or NewDataReceived2 raised it, and NextEvent takes them in order,
''' failing after 5 s. Sharing the "serial line" collection keeps these tests from running alongside
''' Form1Tests on the same line. The constructor clears the far end's input so one test's leftovers
''' do not reach the next, and Dispose closes the port.
''' </summary>
<Collection("serial line")>
Public Class Rs232Tests
    Implements IDisposable

    Private ReadOnly Line As TestLine
    Private WithEvents Com As New RS232
    Private ReadOnly Received As New Concurrent.BlockingCollection(Of Tuple(Of Short, String, Integer))

    Public Sub New(line As TestLine)
        Me.Line = line
        line.Far.DiscardInBuffer()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Com.PortClose()
    End Sub

    Private Sub Com_NewDataReceived1(value As Short, Msg As String) Handles Com.NewDataReceived1
        Received.Add(Tuple.Create(value, Msg, 1))
    End Sub

    Private Sub Com_NewDataReceived2(value As Short, Msg As String) Handles Com.NewDataReceived2
        Received.Add(Tuple.Create(value, Msg, 2))
    End Sub

    Private Function NextEvent() As Tuple(Of Short, String, Integer)
        Dim got As Tuple(Of Short, String, Integer) = Nothing
        Assert.True(Received.TryTake(got, 5000), "no event")
        Return got
    End Function

    <Fact>
    Public Sub SendsAndClassifiesEachReplyLine()
        Com.PortOpen(TestLine.Near, 9600)
        Com.SendMessage("ATE0" & vbCrLf)
        Assert.Equal("ATE0" & vbCrLf, Line.Heard())
        Dim replies = {"OK", "SHUT OK", "CONNECT OK", "CONNECT 9600", "BUSY", "NO CARRIER",
                       "ERROR", "+CME ERROR: 10", "CLOSED", "RING", "+CLIP: ""0123""", "HELLO"}
        ' The first half ends in an empty line, which leaves a lone CR until the second half comes.
        Line.Far.Write(String.Join(vbCrLf, replies.Take(6)) & vbCrLf & vbCrLf)
        ' Six events are taken even though the written text ends in an extra CR LF; that empty
        ' line must raise nothing.
        Dim codes = Enumerable.Range(0, 6).Select(Function(i) NextEvent()).ToList()
        Line.Far.Write(String.Join(vbCrLf, replies.Skip(6)) & vbCrLf)
        codes.AddRange(Enumerable.Range(0, 6).Select(Function(i) NextEvent()))
        ' +CME ERROR counts as 0 like ERROR, CLOSED is 0, RING is 3, +CLIP is 4, and an unknown
        ' line such as HELLO is 10: twelve events for twelve replies.
        Assert.Equal(New Short() {1, 1, 5, 5, 0, 0, 0, 0, 0, 3, 4, 10}, codes.Select(Function(c) c.Item1))
        Assert.Equal(replies, codes.Select(Function(c) c.Item2))
        ' Direction was left at its default, so the events arrive through NewDataReceived1.
        Assert.Equal(1, codes.Last().Item3)
    End Sub

    <Fact>
    Public Sub PromptAndEscapeAreRaisedWithoutCr()
        Com.PortOpen(TestLine.Near, 9600)
        Line.Far.Write(">")
        ' The prompt arrives with no CR and is still raised at once, with code 2; "+++" is
        ' likewise raised without a CR, with code 0.
        Assert.Equal(Tuple.Create(2S, ">", 1), NextEvent())
        Line.Far.Write("+++")
        Assert.Equal(Tuple.Create(0S, "+++", 1), NextEvent())
    End Sub

    <Fact>
    Public Sub DirectionTrueRaisesTheSecondEvent()
        Com.PortOpen(TestLine.Near, 9600)
        ' With Direction set to True, the same RING classification is raised through
        ' NewDataReceived2 instead.
        Com.Direction = True
        Line.Far.Write("RING" & vbCrLf)
        Dim got = NextEvent()
        Assert.Equal(3S, got.Item1)
        Assert.Equal(2, got.Item3)
    End Sub

    <Fact>
    Public Sub SendOnAClosedPortAnswersNoAnswer()
        ' The port was never opened, yet the send raises -1 with "NO ANSWER" as an event instead
        ' of throwing to the caller.
        Com.SendMessage("AT" & vbCrLf)
        Assert.Equal(Tuple.Create(-1S, "NO ANSWER", 1), NextEvent())
    End Sub
End Class
