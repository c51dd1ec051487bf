Imports System.Net
Imports System.Net.Sockets
Imports Xunit

<Collection("Panel")>
Public Class SiaTests
    ''' <summary>A manager listening on Port (and Port + 1000) that keeps what it raises.</summary>
    Private Class Listener
        Public ReadOnly Manager As GalaxyManager
        ''' <summary>
        ''' Blocking collections let the test wait, with a timeout, for what the manager raises on
        ''' its listener threads.
        ''' </summary>
        Public ReadOnly Events As New Concurrent.BlockingCollection(Of GalaxyManager.SiaEvent)
        Public ReadOnly Messages As New Concurrent.BlockingCollection(Of String)

        Public Sub New(ByVal Port As Integer)
            Manager = New GalaxyManager("127.0.0.1", Port, "543210", 2000)
            AddHandler Manager.SIAEventArrived, Sub(e) Events.Add(e)
            AddHandler Manager.AC_MessageArrived, Sub(m) Messages.Add(m)
            ' Listening starts on other threads, so the first connections may be refused and
            ' Connect retries them.
            Manager.StartListening()
        End Sub

        Public Function NextEvent() As GalaxyManager.SiaEvent
            Dim e As GalaxyManager.SiaEvent = Nothing
            ' TryTake waits up to five seconds, so a missing event fails the test instead of
            ' hanging it.
            Assert.True(Events.TryTake(e, 5000), "no SIA event")
            Return e
        End Function
    End Class

    <Fact>
    Public Sub ReportRaisesItsEventAndIsAcknowledged()
        Dim l As New Listener(12002)
        ' Three frames: the "#" account block, the "N" data block with its fields split by "/",
        ' and the "A" text block that raises the event.
        Dim acks As List(Of String) = SendReport(12002, "#1234", "Nti14:05/ri02/id005/BA1011", "ABurglary front door")
        Dim e As GalaxyManager.SiaEvent = l.NextEvent()

        ' Each answer is a one-byte frame: header 0x40 for length one, data 0x38, and check byte
        ' FF XOR 40 XOR 38, which is 87.
        Assert.Equal(New String() {"40-38-87", "40-38-87", "40-38-87"}, acks.ToArray())
        Assert.Equal(1234, e.SiteCode)
        Assert.Equal("14:05", e.Time.ToString("HH:mm"))
        Assert.Equal(2, e.Group)
        Assert.Equal(5, e.User)
        Assert.Equal("BA", e.EventCode)
        Assert.Equal("Burglary Alarm", e.EventDescription)
        ' The zone follows the two-letter event code in the last field, "BA1011" giving 1011.
        Assert.Equal(1011, e.Zone)
        Assert.Equal("Burglary front door", e.Description)
        Assert.True(e.NewAlarm)

        ' Once stopped, the port is free again.
        l.Manager.StopListening()
        ' TcpListener.Start throws a SocketException if the port is still bound, which would fail
        ' the test.
        Dim again As New TcpListener(IPAddress.Any, 12002)
        again.Start()
        again.Stop()
    End Sub

    <Fact>
    Public Sub ReportFieldsAreKnownByTheirLetters()
        Dim l As New Listener(12003)
        ' A group report: no zone, fields in another order, a peripheral.
        SendReport(12003, "#77", "Npi012/ri03/CL", "AClosing")
        Dim e As GalaxyManager.SiaEvent = l.NextEvent()
        Assert.Equal(0, e.Zone)
        Assert.Equal(3, e.Group)
        ' "pi012" gives peripheral 12, the leading zero dropped.
        Assert.Equal(12, e.Peripheral)
        Assert.Equal("CL", e.EventCode)
        Assert.Equal("Closing Report", e.EventDescription)

        ' An "A" block with no "#" before it raises the last event again, with its new text.
        SendReport(12003, "ASecond text")
        Dim again As GalaxyManager.SiaEvent = l.NextEvent()
        ' Same checks that the earlier object is raised again, its description overwritten.
        Assert.Same(e, again)
        Assert.Equal("Second text", again.Description)
        l.Manager.StopListening()
    End Sub

    <Fact>
    Public Sub MessagesGoBothWaysOnThePortPlus1000()
        Dim l As New Listener(12004)
        ' 13004 is the listener's port 12004 plus 1000.
        Using c As TcpClient = Connect(13004)
            Dim s As NetworkStream = c.GetStream()
            Dim sent() As Byte = Text.Encoding.ASCII.GetBytes("<restart>")
            s.Write(sent, 0, sent.Length)
            Dim message As String = Nothing
            Assert.True(l.Messages.TryTake(message, 5000))
            Assert.Equal("<restart>", message)

            ' A shorter message after a longer one is only itself.
            sent = Text.Encoding.ASCII.GetBytes("<doSync>")
            s.Write(sent, 0, sent.Length)
            Assert.True(l.Messages.TryTake(message, 5000))
            Assert.Equal("<doSync>", message)

            l.Manager.SendMsgAC("<doSyncGroupStat>")
            l.Manager.SendMsgAC("") ' an empty message goes as <doSync>
            Dim got(63) As Byte
            Dim n As Integer = 0
            ' TCP may split or join the two writes, so reading goes on until all 25 characters (17
            ' and 8) are in, each Read waiting at most the 5000 ms Connect sets.
            While n < 25
                n += s.Read(got, n, got.Length - n)
            End While
            Assert.Equal("<doSyncGroupStat><doSync>", Text.Encoding.ASCII.GetString(got, 0, n))
        End Using
        ' Stopping frees both ports for later runs.
        l.Manager.StopListening()
    End Sub
End Class
