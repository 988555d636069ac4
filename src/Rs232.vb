Imports System.Threading.Thread
Imports System.IO.Ports
Imports System.Timers

''' <summary>
''' Serial link to the modem. Reply lines split on CR are classified on a timer, using the same
''' codes as the socket client. A "&gt;" prompt or "+++" is reported as soon as it arrives.
''' </summary>
Public Class RS232
    ' MOM 3 events defined for 0: no answer, 1 call incoming, 10 MSG to be used in Main as needed
    Event NewDataReceived1(ByVal value As Short, ByVal Msg As String)  '1: answer OK, 10:STR
    Event NewDataReceived2(ByVal value As Short, ByVal Msg As String)  '0: no answer, 1: answer with CALL 2: SHELL CLOSED
    Event ComNotOpen(ByVal Com As String)
    Private LongWaitValue As UShort = 100           'Time to wait befor sending the message
    Private MyLongTime As Boolean = False       'long time request as an integer multiple of 40 mS ( firmware limit )
    Private MyTalk As Boolean = False       'true while talking
    Private MyDir As Boolean = False    'if true COM2
    Private TCP_F As Boolean = False    'if true TCP/IP
    Private MyName As String                'PORT NAME
    Private MyInMsg As String               'inning message from modem
    Private MyOutMsg As String              'outgoing message to the modem
    Private RSInMsg As String               'inning message vector
    Private Storage As String = ""           'intermediate storage for a STR message

    Public WithEvents MySerialPort As New SerialPort
    Private WithEvents MyTimer As New System.Timers.Timer
    Private Tau As Integer = 100 'default 100milliseconds
    Private MyCounter As Short = 0              'counter for completions


    Private F1Streamer As Byte
    Private retValue As Short

    ' SET or READ Direction 1 for SIM 2, False for SIM 1
    Property Direction() As Boolean
        Get
            Return MyDir
        End Get
        Set(ByVal value As Boolean)
            MyDir = value
        End Set
    End Property

    'SET OR READ TCP/IP BORROWER OR NOT
    Property TCPFlag() As Boolean
        Get
            Return TCP_F
        End Get
        Set(ByVal value As Boolean)
            TCP_F = value
        End Set
    End Property

    'SET OR GET IN BUFF TALKING OR NOT
    Property IN_BUFF() As Boolean
        Get
            Return MyTalk
        End Get
        Set(ByVal value As Boolean)
            MyTalk = value
        End Set
    End Property

    'READ ONLY MESSAGE TAKEN FROM SERIAL PORT
    ReadOnly Property InString() As String
        Get
            Return MyInMsg
        End Get
    End Property

    'WRITE ONLY MESSAGE TO BE SENT THROUGH SERIAL PORT
    WriteOnly Property OutString() As String
        Set(ByVal value As String)
            MyOutMsg = value
        End Set
    End Property

    'PORT NAME
    Property MyPortName() As String
        Get
            Return MyName
        End Get
        Set(ByVal value As String)
            MyName = value
        End Set
    End Property

    'Open serial port and relevant timer
    'Set the port parameters, then open port and relevant timer
    Sub PortOpen(ByVal Name As String, ByVal BRset As UInt32)

        MyPortName = Name
        ' The timer keeps firing every Tau milliseconds (100 by default) while the port is open
        ' and drains any complete lines.
        MyTimer.AutoReset = True          'continuous timing
        MyTimer.Interval = Tau            '5 or more integral multiples of 40 mS
        Try
            With MySerialPort
                .PortName = Name                  'Name of the serial port,,
                .BaudRate = CInt(BRset)               'Speed of Baud, es 9.600, 57.600 etc.
                .Parity = Parity.None           'Type of Parity
                .DataBits = 8                   'Number of bit (7 or 8)
                .StopBits = StopBits.One        'Type of StopBits.One or StopBits.Two
                .Handshake = Handshake.None     'Set the Handshake
                .RtsEnable = False              'Set the RTS enabled to 1
            End With
            ' Open throws if the port name is invalid or the port is already in use. The exception
            ' goes to the caller, and in that case the timer is not started.
            MySerialPort.Open()                  'Open the Serial Port (only if is it close!!)
            MyTimer.Start()
        Catch e As Exception
            Throw e
        End Try
    End Sub

    'data received from serial port
    'Read Serial Port: MySerialPort.ReadExisting() read messages if any
    'Obviously the most important event......this event process all the year informations
    ' Synchronized with MyTimer_Tick: both change RSInMsg, from different threads.
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.Synchronized)>
    Private Sub MySerialPortDataReceived(ByVal sender As Object, ByVal e As SerialDataReceivedEventArgs) Handles MySerialPort.DataReceived
        Try
            ' LF is stripped and CR is kept, because the timer splits lines on CR alone.
            RSInMsg += MySerialPort.ReadExisting.Replace(vbLf, "")
        Catch ex As Exception
            ' The port closed or went away under the read: nothing more to take from it.
            Exit Sub
        End Try

        ' command answer
        If InStr(RSInMsg, ">") > 0 Then
            retValue = 2        ' the code delegating the calls must handle properly with ESC and a CR
            ' Restarting delays the next tick by a full Tau after this event.
            RestartTimer()      'reset timer 
            ' DataEvent
            If MyDir Then
                RaiseEvent NewDataReceived2(retValue, RSInMsg)     'COM2 (direction 1)
            Else
                RaiseEvent NewDataReceived1(retValue, RSInMsg)     'COM1 ( direction 0 )
            End If
            RSInMsg = ""                     'buffer cleared
        End If

        ' Shell connection closed
        If InStr(RSInMsg, "+++") > 0 Then
            retValue = 0                    ' shell connection closed
            RestartTimer()      'reset timer 
            ' DataEvent
            If MyDir Then
                RaiseEvent NewDataReceived2(retValue, RSInMsg)     'COM2 (direction 1)
            Else
                RaiseEvent NewDataReceived1(retValue, RSInMsg)     'COM1 ( direction 0 )
            End If
            RSInMsg = ""                     'buffer cleared
        End If
    End Sub

    ' restart timer
    Sub RestartTimer()
        MyTimer.Stop()              'Stop timer
        MyTimer.Start()             'Restart timer
    End Sub

    'Send a message through the serial port
    'Check if everything is OK, write a value in the serial port if it's open
    'The messages are not CR terminated
    Sub SendMessage(ByVal MyOutMsg As String)
        'If the port COM is open
        If MySerialPort.IsOpen = True Then
            Try
                MySerialPort.Write(MyOutMsg)        'write value in the serial port
            Catch e As Exception
                Throw e
            End Try
            MyOutMsg = ""       'buffer cleared
            ' Storage and retValue are reset so the next reply starts clean.
            Storage = ""        ' buffer cleared
            retValue = -1       'next string
        Else
            ' DataEvent, no answer from modem
            If MyDir Then
                RaiseEvent NewDataReceived2(10, "NO ANSWER")     '10 message from Serial port, all messages grouped under 10, COM2 (direction 1)
            Else
                RaiseEvent NewDataReceived1(-1, "NO ANSWER")     'message from Serial port, COM1 ( direction 0 )
            End If
        End If
    End Sub

    'Close communication port
    'This is a routine invoked when exiting the program
    Sub PortClose()
        MyTimer.Stop()                            ' PortOpen starts it again
        Try
            ' Close errors are ignored so the program can still exit.
            MySerialPort.Close()                  ' Close the Serial Port (only if is it already open!!)
        Catch e As Exception
            'do nothing
        End Try

    End Sub


    ' Raises the data events when data is received in serial buffer (up to CR)
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.Synchronized)>
    Private Sub MyTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyTimer.Elapsed
        Dim slen As Integer = 0
        ' Mono's SerialPort never raises DataReceived, so the tick hands on what the port holds.
        If MySerialPort.IsOpen AndAlso MySerialPort.BytesToRead > 0 Then MySerialPortDataReceived(MySerialPort, Nothing)
        If Len(RSInMsg) = 0 Then Exit Sub       ' empty buffer, nothing to do'

        ' Given "OK" CR CR "RING" CR "+CL", the first pass raises 1 for "OK", the second removes
        ' the lone CR, and the third raises 3 for "RING". "+CL" then has no CR, so it waits for a
        ' later tick.
        Do
            slen = InStr(RSInMsg, vbCr)                   ' search for a CR

            If slen <> 0 And Len(RSInMsg) > 0 Then       ' terminator found
                ' terminatore cr digitato
                If slen = 1 Then                        ' discarding char(CR) alone
                    RSInMsg = Mid(RSInMsg, 2)
                ElseIf slen > 1 Then            ' chatter char found and mid substring not empty
                    ' buffer demodulation
                    ' main buffer GRT modem 
                    MyInMsg = Mid(RSInMsg, 1, slen).Replace(vbCr, "")
                    ' Cutting latest data to command acknowledge
                    RSInMsg = Mid(RSInMsg, slen + 1)
                    retValue = -1        'manda dati dal Modem
                    ' modem response
                    If StrComp(MyInMsg, "OK") = 0 Then
                        retValue = 1        ' answer OK
                    ElseIf StrComp(MyInMsg, "SHUT OK") = 0 Then
                        retValue = 1        ' answer OK (shell closed)
                    ElseIf StrComp(MyInMsg, "CONNECT OK") = 0 Then
                        retValue = 5        ' connection established
                    ElseIf StrComp(MyInMsg, "CONNECT 9600") = 0 Then
                        retValue = 5        ' connection established
                    ElseIf StrComp(MyInMsg, "BUSY") = 0 Then
                        retValue = 0        ' connection status BUSY
                    ElseIf InStr(MyInMsg, "NO ") > 0 Then
                        retValue = 0        ' connection status: NO ANSWER, NO CARRIER
                    ElseIf InStr(MyInMsg, "ERROR") > 0 Then
                        retValue = 0        ' connection status ERROR
                    ElseIf InStr(MyInMsg, "RING") > 0 Then
                        retValue = 3        ' incoming call
                    ElseIf InStr(MyInMsg, "+CLIP") > 0 Then
                        retValue = 4        ' caller number
                    ElseIf InStr(MyInMsg, "+CME ERROR:") > 0 Then
                        retValue = 0        ' equipment error
                    ElseIf InStr(MyInMsg, "CLOSED") > 0 Then
                        retValue = 0        ' shell closed
                    End If

                    ' Each event carries the line it classifies, e.g. the +CLIP text for code 4.
                    Storage = MyInMsg
                    ' string to be transmitted, not normal use
                    If retValue = -1 Then
                        retValue = 10           'String
                    End If
                    MyInMsg = ""          'buffer cleared

                   
                    ' invio dei risultati del processing a chi deve riceverli
                    If MyDir Then
                        RaiseEvent NewDataReceived2(retValue, Storage)     'COM2 (direction 1)
                    Else
                        RaiseEvent NewDataReceived1(retValue, Storage)     'COM1 ( direction 0 )
                    End If
                End If


            End If
        Loop Until Len(RSInMsg) = 0 Or slen = 0

    End Sub

End Class
