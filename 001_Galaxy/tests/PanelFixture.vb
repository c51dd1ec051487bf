Imports System.Diagnostics
Imports System.Net.Sockets
Imports Xunit

' The ports are fixed, so no two tests run at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the panel stand-in from stubs/ on 127.0.0.1:10005 and keeps the lines it prints, one for
''' each command it gets.
''' </summary>
Public Class PanelFixture
    Implements IDisposable

    Private ReadOnly Panel As Process
    Private ReadOnly Lines As New List(Of String)
    Private ReadOnly Ready As New Threading.ManualResetEventSlim()

    Public Sub New()
        Dim info As New ProcessStartInfo("mono", """" & IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GalaxyPanel.exe") & """")
        info.UseShellExecute = False
        info.RedirectStandardInput = True
        info.RedirectStandardOutput = True
        Panel = Process.Start(info)
        AddHandler Panel.OutputDataReceived, Sub(sender, e)
                                                 If e.Data Is Nothing Then Return
                                                 SyncLock Lines
                                                     Lines.Add(e.Data)
                                                 End SyncLock
                                                 Ready.Set()
                                             End Sub
        Panel.BeginOutputReadLine()
        Ready.Wait(10000)
    End Sub

    ''' <summary>
    ''' Whether the panel got a command starting with these characters. Its lines come in order, a
    ''' little after its answers, so this waits up to three seconds.
    ''' </summary>
    Public Function Got(ByVal Command As String) As Boolean
        For i As Integer = 1 To 30
            SyncLock Lines
                If Lines.Exists(Function(l) l.StartsWith("> " & Command)) Then Return True
            End SyncLock
            Threading.Thread.Sleep(100)
        Next
        Return False
    End Function

    Public Function Manager(Optional ByVal UserCode As String = "543210") As GalaxyManager
        Return New GalaxyManager("127.0.0.1", 10002, UserCode, 2000)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Panel.Kill()
        Panel.WaitForExit()
    End Sub
End Class

<CollectionDefinition("Panel")>
Public Class PanelCollection
    Implements ICollectionFixture(Of PanelFixture)
End Class

''' <summary>A client of the library's listening ports, as the panel or the access-control application.</summary>
Public Module Client
    Public Function Connect(ByVal Port As Integer) As TcpClient
        ' The listeners start on threads of their own, so the first tries may be refused.
        For i As Integer = 1 To 50
            Try
                Dim c As New TcpClient("127.0.0.1", Port)
                c.ReceiveTimeout = 5000
                Return c
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        Return New TcpClient("127.0.0.1", Port)
    End Function

    ''' <summary>Sends each block as a SIA frame that asks for an ACK, and returns the ACKs as hex.</summary>
    Public Function SendReport(ByVal Port As Integer, ByVal ParamArray Blocks() As String) As List(Of String)
        Dim acks As New List(Of String)
        Using c As TcpClient = Connect(Port)
            Dim s As NetworkStream = c.GetStream()
            For Each block As String In Blocks
                Dim frame(block.Length + 1) As Byte
                frame(0) = CByte(&H40 Or (block.Length - 1))
                Text.Encoding.ASCII.GetBytes(block, 0, block.Length, frame, 1)
                Dim check As Byte = &HFF
                For i As Integer = 0 To block.Length
                    check = check Xor frame(i)
                Next
                frame(block.Length + 1) = check
                s.Write(frame, 0, frame.Length)
                Dim ack(15) As Byte
                Dim n As Integer = s.Read(ack, 0, ack.Length)
                acks.Add(BitConverter.ToString(ack, 0, n))
            Next
        End Using
        Return acks
    End Function
End Module
