Imports System.Text
Imports System.Net.Sockets
Imports System.Net
Imports System.Threading
''' <summary>
''' Runs two TCP listeners on background threads and can also send one-shot commands. The listener
''' on the given port decodes framed messages and raises DataArrived. The listener on that port plus
''' 1000 relays raw text through DataArrivedAC and takes replies through SendMsgAC.
''' </summary>
Public Class ClassSIA
    ''' <summary>
    ''' Raised synchronously from the SIA_Main thread, so handlers run on that background thread and
    ''' delay the next read until they return.
    ''' </summary>
    Public Event DataArrived(ByVal St As String)
    ''' <summary>
    ''' Raised from the AC_Main thread once per completed Read, carrying all the bytes of that read
    ''' converted to text.
    ''' </summary>
    Public Event DataArrivedAC(ByVal St As String)
    ''' <summary>
    ''' Both listeners are created inside their thread methods rather than in New, so they are
    ''' Nothing until those threads have started.
    ''' </summary>
    Dim TcpSia As TcpListener
    Dim tcpAC As TcpListener
    Dim tSia As Thread
    Dim tAC As Thread
    ''' <summary>
    ''' Shared between the AC_Main thread and callers of SendMsgAC, which writes to streamPC while
    ''' the listener thread may be reading from it.
    ''' </summary>
    Dim clientPC As TcpClient
    Dim streamPC As NetworkStream

    ''' <summary>
    ''' Set to True by StopListening and polled by both loops; nothing in this class sets it back to
    ''' False.
    ''' </summary>
    Dim StopMe As Boolean
    Dim port As Integer
    ''' <summary>
    ''' Derived in New as port + 1000, so a listen port of 10002 gives 11002 here.
    ''' </summary>
    Dim portAC As Integer

    ''' <summary>
    ''' The flag is set before the listeners are stopped. When a blocked AcceptTcpClient throws, the
    ''' inner Catch logs it, and the outer While then sees StopMe and exits. A Read that is already
    ''' waiting on a connected client is not woken by this.
    ''' </summary>
    Sub StopListening()
        Try

            WriteDebug("TCPSia:StopListening ... ")
            StopMe = True
            ' Closing the listeners ends their blocking accepts and frees the ports.
            If TcpSia IsNot Nothing Then TcpSia.Stop()
            If tcpAC IsNot Nothing Then tcpAC.Stop()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Each call starts two new background threads, so the listeners do not keep the process alive.
    ''' Ports are bound inside those threads after this returns, so a bind failure is logged there
    ''' instead of surfacing here.
    ''' </summary>
    Sub StartListening()
        Try
            WriteDebug("TCPSia:StartListening ... ")
            tSia = New Thread(AddressOf SIA_Main)
            tSia.IsBackground = True
            tSia.Start()
            tAC = New Thread(AddressOf AC_Main)
            tAC.IsBackground = True
            tAC.Start()
        Catch ex As Exception
            WriteDebug("TCPSia:Exception " & ex.ToString)
        End Try
    End Sub
    Private Sub SIA_Main()
        Try

            Dim IPSia As System.Net.IPAddress = System.Net.IPAddress.Parse("0.0.0.0")

            TcpSia = New TcpListener(IPSia, port)

            TcpSia.Start()

            ' Buffer for reading data
            Dim bytes As Byte() = New [Byte](1024) {}

            ' Declared outside the loop so the inner Catch can close whichever client was being
            ' served.
            Dim client As TcpClient = Nothing
            Dim ii As Integer
            Dim stream As NetworkStream
            Dim SMCode As String
            Dim LenData As Integer
            Dim WithACK As Boolean
            ' Three elements, indices 0 to 2, holding the fixed reply sent when the acknowledge
            ' flag is set.
            Dim Buff(2) As Byte
            Dim DataSia As String
            ' Clients are served one at a time; the next accept happens only after the current
            ' peer closes (Read returns 0) or an error occurs.
            While Not StopMe
                Try
                    WriteDebug(Now & " TCPSia:Waiting for a connection on port " & port & " ... ")
                    ' Perform a blocking call to accept requests.
                    client = TcpSia.AcceptTcpClient()
                    WriteDebug("TCPSia:Connected! " & Now)
                    stream = client.GetStream()
                    ' Loop to receive all the data sent by the client.
                    ii = stream.Read(bytes, 0, bytes.Length)
                    While ii <> 0
                        ' Translate data bytes to a ASCII string.
                        SMCode = zero(Hex(bytes(0)), 0)

                        SMCode = Binaire(SMCode)
                        WithACK = (Mid(SMCode, 2, 1) = "1")
                        ' Characters 3–4 are prefixed with "00" so that both halves pass through
                        ' Hexa as 4-character groups, and the joined result goes to Hex2Dec.
                        LenData = Hex2Dec(Hexa("00" & Mid(SMCode, 3, 2)) & Hexa(Mid(SMCode, 5, 4)))

                        ' The reply is written before the event is raised, so the sender gets it
                        ' even if a handler is slow or throws.
                        If WithACK Then
                            Buff(0) = &H40
                            Buff(1) = &H38
                            Buff(2) = &H87
                            stream.Write(Buff, 0, Buff.Length)
                        End If
                        ' A length of 0 still gets its acknowledgement but raises no event.
                        If LenData > 0 Then
                            DataSia = ""
                            ' Caps the copy at the header byte plus LenData bytes plus one trailer
                            ' byte, and at the bytes actually read, so stale buffer contents are
                            ' excluded. Example: LenData 5 with 20 bytes read gives min(7, 19) =
                            ' 7; with 4 bytes read it gives 3.
                            Dim LastIndex As Integer = Math.Min(LenData + 2, Math.Min(ii, bytes.Length) - 1)
                            For ii = 0 To LastIndex
                                DataSia = DataSia + Ascii(Hex(bytes(ii)))
                            Next
                            WriteDebug("Receive Data: " & DataSia)
                            ' Mid drops the first and last characters, which come from the header
                            ' byte and the byte at LastIndex.
                            RaiseEvent DataArrived(Mid(DataSia, 2, Len(DataSia) - 2))
                        End If
                        ' StopMe is only checked after a Read returns, so a silent connected
                        ' client keeps this thread blocked.
                        If StopMe Then Exit While
                        ' Performs a blocking call to receive requests.
                        ii = stream.Read(bytes, 0, bytes.Length)
                    End While
                    ' Perform a blocking call to close socket.
                    client.Close()
                Catch ex As Exception
                    WriteDebug("TCPSia:ErrorHandler Exception " & ex.ToString)
                    If client IsNot Nothing Then client.Close()
                End Try
            End While
        Catch ex As Exception
            WriteDebug("TCPSia: Exception: " & ex.ToString)
        Finally
            ' Runs on every exit path; StopListening checks for Nothing, so either side may stop
            ' the listener first.
            TcpSia.Stop()
            TcpSia = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Messages containing "XTD*" skip the debugger output but are still passed to WriteDebugLog.
    ''' </summary>
    Private Sub WriteDebug(ByVal St As String)
        If Not St.Contains("XTD*") Then
            OutputDebugString(Now & " " & St & vbNewLine)
        End If
        WriteDebugLog(St)
    End Sub
    ''' <summary>
    ''' Opens a new connection for every call and returns the reply text, or "" on timeout or any
    ''' exception. Timeout bounds both the connect wait and the read. mAnswerHex is only assigned
    ''' once a reply has been read; otherwise it keeps the caller's value.
    ''' </summary>
    Public Function SendAsciiCommand(ByVal GalaxyIP As String, ByVal Command As String, ByRef mAnswerHex As String, Optional ByVal Timeout As Long = 5000) As String
        Dim bytes As Byte()
        Dim Ans As String
        Dim client As System.Net.Sockets.TcpClient = Nothing

        Try

            Ans = ""
            WriteDebug("SAC: Send Ascii: " & Command)
            Dim Cmd As String
            Dim Header As String
            Dim dataw() As Byte
            'Prepare Binary Commande
            Cmd = Ascii2Hex(Command)
            ' The length used is Len(Command) - 1, not the full length. The resulting 8-character
            ' string is split into two 4-character halves, and each half goes through Hexa.
            Header = "01" & Right(zero(Binaire(Hex(Len(Command) - 1)), 8), 6)
            Header = Hexa(Mid(Header, 1, 4)) & Hexa(Mid(Header, 5, 4))
            Cmd = zero(Header, 2) & Cmd
            Cmd = Replace(Cmd, " ", "")


            ' The CRC is computed after spaces are removed, so it covers exactly the hex text that
            ' FillBytes turns into bytes.
            Cmd = Cmd & CRC(Cmd)
            WriteDebug("SAC: Send Hex with Header/CRC: " & Cmd)
            dataw = FillBytes(Cmd)
            client = New System.Net.Sockets.TcpClient()
            ' BeginConnect with a WaitOne is used because a plain Connect cannot be given a
            ' timeout.
            Dim asyncResult As IAsyncResult = client.BeginConnect(GalaxyIP, GalaxyManager.myCommandPort, Nothing, Nothing)

            Dim waitHandle As WaitHandle = asyncResult.AsyncWaitHandle

            Try
                ' On timeout the client is closed and EndConnect is never called.
                If Not waitHandle.WaitOne(TimeSpan.FromMilliseconds(Timeout), False) Then
                    client.Close()
                    WriteDebug("SAC:TimeoutException while connecting to " & GalaxyIP & " after " & Timeout & "ms")
                    Return ""
                End If

                ' Rethrows any connect failure, such as a refused connection, into the outer
                ' Catch, which returns "".
                client.EndConnect(asyncResult)
            Finally
                ' Released whether the connect succeeded, timed out or threw.
                waitHandle.Close()
            End Try
            Dim stream As NetworkStream = client.GetStream()
            'Send Data request
            stream.Write(dataw, 0, dataw.Length)
            ' Set the time-out value while reading.
            stream.ReadTimeout = Timeout

            'Receive the Answer
            bytes = New [Byte](256) {}
            ' Only what a single Read returns, at most 257 bytes, becomes the answer. A read
            ' timeout throws into the outer Catch.
            Try
                Dim i As Integer
                ' Receive the data sent by the panel.
                i = stream.Read(bytes, 0, bytes.Length)
                ' The count i limits the conversion to the bytes actually received.
                Dim HexaAns As String = Bytes2Hex(bytes, i)
                WriteDebug("SAC: Receive Hex: " & HexaAns)
                mAnswerHex = HexaAns
                ' Spaces are stripped from the hex text before it is passed to Ascii.
                Ans = Ascii(Replace(HexaAns, " ", ""))
                WriteDebug("SAC: Receive Ascii: " & Ans)
            Finally
                stream.Close()
            End Try
            client.Close()
            Return Ans
        Catch ex As Exception
            WriteDebug("SAC:Exception  " & ex.ToString)
            If client IsNot Nothing Then client.Close()
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Maps a two-letter event code to fixed display text. Any unlisted code, including an empty
    ''' string, returns "".
    ''' </summary>
    Public Function GetEventDescription(ByVal EV As String) As String
        Select Case EV
            Case "AR" : Return "AC Restoral"
            Case "AC" : Return "AC"
            Case "AT" : Return "AC Trouble"

            Case "BA" : Return "Burglary Alarm"
            Case "BB" : Return "Burglary Bypass"
            Case "BC" : Return "Burglary Cancel"
            Case "BJ" : Return "Burglary Trouble Restored"
            Case "BR" : Return "Burglary Restored"
            Case "BT" : Return "Burglary Trouble"
            Case "BU" : Return "Burglary Unbypass"
            Case "BV" : Return "Burglary Confirm"
            Case "BX" : Return "Burglary Test"

            Case "CA" : Return "Auto. Closing"
            Case "CE" : Return "Closing Extend"
            Case "CG" : Return "Close Area"
            Case "CI" : Return "Fail to Close"
            Case "CJ" : Return "Late to Set"
            Case "CL" : Return "Closing Report"
            Case "CP" : Return "Auto Closing"
            Case "CR" : Return "Recent Close"
            Case "CT" : Return "Late to Open"

            Case "DD" : Return "Access Denied"
            Case "DF" : Return "Door Forced"
            Case "DG" : Return "Access Granted"
            Case "DK" : Return "Access Lockout"
            Case "DT" : Return "Door propped (Left open)"

            Case "ET" : Return "Extan. Touble"
            Case "FA" : Return "Fire Alarm"
            Case "FB" : Return "Fire Bypass"
            Case "FJ" : Return "Fire Touble Rest"
            Case "FR" : Return "Fire Restoral"
            Case "FT" : Return "Fire Trouble"
            Case "FU" : Return "Fire Unbypass"
            Case "FX" : Return "Fire Test"

            Case "HA" : Return "Holdup Alarm"
            Case "HB" : Return "Holdup Bypass"
            Case "HJ" : Return "Hold Troub Rest"
            Case "HR" : Return "Hold Restoral"
            Case "HT" : Return "Holdup rouble"
            Case "HU" : Return "Holdup Unbypass"

            Case "JA" : Return "Code Tamper"
            Case "JL" : Return "Log Threshold"
            Case "JT" : Return "Time Changed"

            Case "LB" : Return "Program begin"
            Case "LE" : Return "Listen in Ended"
            Case "LF" : Return "Listen in Begin"
            Case "LR" : Return "Line Restore"
            Case "LT" : Return "Line Trouble"
            Case "LX" : Return "Local Prog end"

            Case "MA" : Return "Medical Alarm"
            Case "MR" : Return "Medical Restral"

            Case "OG" : Return "Open Area"
            Case "OK" : Return "Early Open"
            Case "OP" : Return "Open Report"
            Case "OR" : Return "Disarm alarm"

            Case "PA" : Return "Panic Alarm"
            Case "PB" : Return "Panic Bypass"
            Case "PJ" : Return "Panc Trouble Rest"
            Case "PR" : Return "Panic Restoral"
            Case "PT" : Return "Panic Trouble"
            Case "PU" : Return "Panic Unbypass"

            Case "RC" : Return "Relay Closed"
            Case "RD" : Return "Prog. denied"
            Case "RO" : Return "Relay Open"
            Case "RP" : Return "Automatic test"
            Case "RR" : Return "Power Up"
            Case "RS" : Return "Prog. Success"
            Case "RX" : Return "Maual test"

            Case "TA" : Return "Tamper Alarm"
            Case "TE" : Return "Test End"
            Case "TR" : Return "Tamper Restor"
            Case "TS" : Return "Test Start"

            Case "XH" : Return "RF Int. Reset"
            Case "XQ" : Return "RF Interference"
            Case "XR" : Return "RF Batt Rest"
            Case "XT" : Return "RF Battery Trob"

            Case "YC" : Return "Comms Fail"
            Case "YK" : Return "Comm Restoral"
            Case "YR" : Return "Sys Batt Rest."
            Case "YT" : Return "Sys Batt Troub"
            Case Else
                Return ""
        End Select

    End Function
    ''' <summary>
    ''' Uses the same accept-and-read loop as SIA_Main but with no header parsing and no
    ''' acknowledgement.
    ''' </summary>
    Private Sub AC_Main()
        Try
            Dim IPAC As System.Net.IPAddress = System.Net.IPAddress.Parse("0.0.0.0")
            tcpAC = New TcpListener(IPAC, portAC)
            tcpAC.Start()
            ' Buffer for reading data
            Dim bytes As Byte() = New [Byte](1024) {}

            Dim ii As Integer
            Dim DataAC As String
            While Not StopMe
                Try
                    WriteDebug(Now & " tcpAC: Waiting for a connection on port " & portAC & " ... ")
                    ' Perform a blocking call to accept requests.
                    clientPC = tcpAC.AcceptTcpClient()
                    WriteDebug(" tcpAC: Connected! on port " & portAC & Now)
                    streamPC = clientPC.GetStream()
                    ' Loop to receive all the data sent by the client.
                    ii = streamPC.Read(bytes, 0, bytes.Length)
                    While ii <> 0
                        ' Translate data bytes to a ASCII string.
                        DataAC = ""
                        ' Captures the byte count before ii is reused as the loop counter; a
                        ' 12-byte read copies indices 0 to 11.
                        Dim LastIndex As Integer = ii - 1
                        For ii = 0 To LastIndex
                            DataAC = DataAC + Ascii(Hex(bytes(ii)))
                        Next

                        ' One event is raised per Read, so a message split across TCP segments
                        ' arrives as several events, and several messages may arrive as one.
                        RaiseEvent DataArrivedAC(DataAC)
                        If StopMe Then Exit While
                        ' Performs a blocking call to receive requests.
                        ii = streamPC.Read(bytes, 0, bytes.Length)
                    End While
                    ' Perform a blocking call to close socket.
                    clientPC.Close()
                    ' Cleared so that SendMsgAC reports there is no connection instead of writing
                    ' to a closed stream.
                    streamPC = Nothing

                Catch ex As Exception
                    WriteDebug(" tcpAC:ErrorHandler Exception " & ex.ToString)
                    If clientPC IsNot Nothing Then clientPC.Close()
                    streamPC = Nothing
                End Try
            End While
        Catch ex As Exception
            WriteDebug(" tcpAC: Exception: " & ex.ToString)
        Finally
            tcpAC.Stop()
            tcpAC = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Writes to whichever AC client is connected at the time, from the caller's thread, and only
    ''' logs failures. Encoding.ASCII turns any non-ASCII character into "?".
    ''' </summary>
    Sub SendMsgAC(ByVal txtmsg As String)
        Try
            If streamPC IsNot Nothing Then
                ' An empty message is replaced by "<doSync>".
                If txtmsg = "" Then txtmsg = "<doSync>"
                Dim ack() As Byte = Encoding.ASCII.GetBytes(txtmsg)
                streamPC.Write(ack, 0, ack.Length)
                streamPC.Flush()
                WriteDebug(" tcpAC:SendMsgAC Write " & txtmsg)
            Else
                WriteDebug(" tcpAC:SendMsgAC No current connection to send doSync")
            End If
        Catch ex As Exception
            WriteDebug(" tcpAC:SendMsgAC Exception: " & ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Only records the ports; nothing listens until StartListening is called.
    ''' </summary>
    Sub New(ByVal ListenPort As Integer)
        port = ListenPort
        portAC = ListenPort + 1000
    End Sub
End Class
