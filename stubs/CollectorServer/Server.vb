' Stand-in for the log collector server (not in this code). Listens on 127.0.0.1, reads the
' client's id frame (TcpComm stand-in format), answers "OK" on channel 0 and holds the
' connection until the client closes it.
' Run: mono CollectorServer.exe [port]   (default 22422)
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public Module Server
    Public Sub Main(ByVal args As String())
        Dim port As Integer = If(args.Length > 0, CInt(args(0)), 22422)
        Start(port)
        Console.WriteLine("collector stand-in listening on 127.0.0.1:" & port)
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>Starts listening (port 0 picks a free one) and serves clients on background threads.</summary>
    Public Function Start(ByVal port As Integer) As TcpListener
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Dim t As New Thread(Sub() AcceptLoop(listener)) With {.IsBackground = True}
        t.Start()
        Return listener
    End Function

    Private Sub AcceptLoop(ByVal listener As TcpListener)
        Try
            Do
                Dim c As TcpClient = listener.AcceptTcpClient()
                Dim t As New Thread(Sub() Serve(c)) With {.IsBackground = True}
                t.Start()
            Loop
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    Private Sub Serve(ByVal c As TcpClient)
        Dim id As String = "?"
        Try
            Dim s As NetworkStream = c.GetStream()
            Dim channel As Byte
            Dim data As Byte() = TcpComm.Client.ReadFrame(s, channel)
            If data Is Nothing Then Return
            id = Encoding.UTF8.GetString(data)
            Console.WriteLine("connected: " & id)
            TcpComm.Client.WriteFrame(s, 0, Encoding.UTF8.GetBytes("OK"))
            While TcpComm.Client.ReadFrame(s, channel) IsNot Nothing
            End While
        Catch
        Finally
            c.Close()
            Console.WriteLine("closed: " & id)
        End Try
    End Sub
End Module
