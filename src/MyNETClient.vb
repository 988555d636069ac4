Imports System
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' Socket client for the modem. Each reply is mapped to a numeric code and raised on the event for
''' the selected SIM line: code 1 for OK, 5 for connect, 3 for ring, 4 for caller ID, 0 for failure
''' and 10 for any other text.
''' </summary>
Public Class MyNETClient
    Public Const BufferSize As Integer = 1500   ' ReceiveBuffer size
    ''' <summary>
    ''' A VB array bound is the upper index, so this holds 1501 bytes, but a receive fills at most
    ''' the first 1500.
    ''' </summary>
    Public buffer(BufferSize) As Byte           'input buffer
    Public sb As New StringBuilder()            ' Received data string. 

    ' MOM 2 events defined for 0: no answer, 1: CALL no answer, 10: commands
    Event NewDataReceived1(ByVal value As Short, ByVal Msg As String)  ' answer command 
    Event NewDataReceived2(ByVal value As Short, ByVal Msg As String)  '0: no answer, 1: answer with CALL

    Private MyDir As Boolean = False    'if true COM2
    Private port As UShort              ' IO Port
    Private client As Socket            'Port COMM as CLIENT
    Private ipAddress As IPAddress
    Private response As String = String.Empty ' DatenString
    Private Storage As String = ""


    ' SET or READ Direction 1 for SIM 2, False for SIM 1
    Property Direction() As Boolean
        Get
            Return MyDir
        End Get
        Set(ByVal value As Boolean)
            MyDir = value
        End Set
    End Property


    Property MyClient() As Socket
        Get
            MyClient = client
        End Get
        Set(ByVal value As Socket)
            client = value
        End Set
    End Property

    'Set port as CLIENT, send "STR" data, start receiving
    Sub SendReceive(ByVal MyClient As Socket, ByVal SendString As String)
        ' The callbacks use this field rather than a parameter, so it must be set before the send
        ' and the receive start.
        client = MyClient
        Send(client, SendString)
        Receive(client)
    End Sub

    'Start listenig from client
    Private Sub Receive(ByVal client As Socket)
        Try
            ' Begin receiving the data from the remote device.
            client.BeginReceive(buffer, 0, BufferSize, SocketFlags.None, New AsyncCallback(AddressOf ReceiveCallback), client)
        Catch e As Exception
            Throw e
        End Try
    End Sub


    ''' <summary>
    ''' This runs on a thread-pool thread, so the events are raised there and not on the UI thread.
    ''' It calls BeginReceive again only after a one-character read, so each SendReceive yields at
    ''' most one reply event.
    ''' </summary>
    Private Sub ReceiveCallback(ByVal ar As IAsyncResult)
        'Retrieve data from socket as client.
        Try
            ' Read data from the remote device.
            Dim bytesRead As Integer = client.EndReceive(ar)
            If bytesRead > 0 Then
                ' There might be more data, so store the data received so far.
                sb.Append(Encoding.ASCII.GetString(buffer, 0, bytesRead))
                ' A one-character read is never classified: it stays in sb and the receive goes on.
                If sb.Length > 1 Then
                    response = sb.ToString
                    Dim value As Short = -1        'manda dati dal Modem
                    ' modem response
                    If StrComp(response, "OK") = 0 Then
                        value = 1
                    ElseIf StrComp(response, "SHUT OK") = 0 Then
                        value = 1
                    ElseIf StrComp(response, "CONNECT OK") = 0 Then
                        value = 5
                    ElseIf StrComp(response, "CONNECT 9600") = 0 Then
                        value = 5
                    ElseIf StrComp(response, "BUSY") = 0 Then
                        value = 0
                    ElseIf InStr(response, "NO ") > 0 Then
                        value = 0
                    ElseIf InStr(response, "ERROR") > 0 Then
                        value = 0
                    ElseIf InStr(response, "RING") > 0 Then
                        value = 3
                    ElseIf InStr(response, "+CLIP") > 0 Then
                        value = 4
                    ElseIf InStr(response, "+CME ERROR:") > 0 Then
                        value = 0
                    ElseIf InStr(response, "CLOSED") > 0 Then
                        value = 0
                    End If

                    ' Each event carries the reply it classifies, e.g. the +CLIP text for code 4.
                    Storage = response
                    ' string to be transmitted, not normal use
                    If value = -1 Then
                        value = 10                      ' string value
                    End If


                    response = ""                       'buffer cleared
                    ' DataEvent
                    If MyDir Then
                        RaiseEvent NewDataReceived2(value, Storage)     'COM2 (direction 1)
                    Else
                        RaiseEvent NewDataReceived1(value, Storage)     'COM1 ( direction 0 )
                    End If

                Else
                    Receive(client)
                    Exit Sub
                End If
                ' clear intermediate string
                sb.Clear()
            End If
        Catch e As Exception
            ' A socket closed or reset under the receive ends it here: nothing is rethrown on this
            ' thread-pool thread, where it would end the program.
        End Try
    End Sub

    ' Send data to port as client
    Private Sub Send(ByVal client As Socket, ByVal data As String)
        ' Convert the string data to byte data using ASCII encoding.
        Dim byteData As Byte() = Encoding.ASCII.GetBytes(data)

        Try
            ' Begin sending the data to the remote device.
            client.BeginSend(byteData, 0, byteData.Length, SocketFlags.None, New AsyncCallback(AddressOf SendCallback), client)
        Catch e As Exception
            Throw e
        End Try
    End Sub


    Private Sub SendCallback(ByVal ar As IAsyncResult)
        ' Complete sending the data to the remote device.
        Try
            Dim bytesSent As Integer = client.EndSend(ar)
            Console.WriteLine("Sent {0} bytes to server.", bytesSent)
        Catch e As Exception
            ' As in ReceiveCallback: a socket closed under the send ends it here.
        End Try
    End Sub

    ' Close Socket
    Sub NetClose()
        ' Release the socket.
        Try
            ' Shutdown comes before Close so pending data in both directions is ended first.
            client.Shutdown(SocketShutdown.Both)
            client.Close()
        Catch e As Exception
            client.Close()                  ' a dropped link fails Shutdown; the socket is still released
            Throw e
        End Try
    End Sub

End Class
