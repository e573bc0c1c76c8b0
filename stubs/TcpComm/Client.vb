' Stand-in for the third-party TcpComm library (TcpComm.Client and
' TcpComm.Utilities.LargeArrayTransferHelper), with only the members 009_RTConfig calls.
' Wire format: one frame = channel byte + Int32 length (little endian) + payload.
' Connect sends the client id as a frame on channel 0 and waits for the server's answer frame.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public Class Client
    Public Delegate Sub ClientCallback(ByVal bytes As Byte(), ByVal dataChannel As Byte)

    Private ReadOnly m_Callback As ClientCallback
    Private ReadOnly m_NoDelay As Boolean
    Private ReadOnly m_TimeoutSeconds As Integer
    Private m_Tcp As TcpClient
    Private m_Running As Boolean

    Public Sub New(ByVal callback As ClientCallback, ByVal noDelay As Boolean, ByVal timeoutSeconds As Integer)
        m_Callback = callback
        m_NoDelay = noDelay
        m_TimeoutSeconds = timeoutSeconds
    End Sub

    Public ReadOnly Property isClientRunning As Boolean
        Get
            Return m_Running
        End Get
    End Property

    ''' <summary>Connects, sends the id and waits for the server's answer; False with errMsg on failure.</summary>
    Public Function Connect(ByVal ip As String, ByVal port As UShort, ByVal id As String, ByRef errMsg As String) As Boolean
        Try
            m_Tcp = New TcpClient() With {.NoDelay = m_NoDelay}
            If Not m_Tcp.ConnectAsync(ip, port).Wait(m_TimeoutSeconds * 1000) Then Throw New TimeoutException("Connect timed out")
            Dim s As NetworkStream = m_Tcp.GetStream()
            s.ReadTimeout = m_TimeoutSeconds * 1000
            WriteFrame(s, 0, Encoding.UTF8.GetBytes(id))
            Dim channel As Byte
            If ReadFrame(s, channel) Is Nothing Then Throw New IOException("No answer from server")
            s.ReadTimeout = Timeout.Infinite
            m_Running = True
            Dim t As New Thread(AddressOf ReceiveLoop) With {.IsBackground = True}
            t.Start()
            Return True
        Catch ex As Exception
            errMsg = If(ex.InnerException IsNot Nothing, ex.InnerException.Message, ex.Message)
            If m_Tcp IsNot Nothing Then m_Tcp.Close()
            m_Running = False
            Return False
        End Try
    End Function

    Public Sub Close(ByVal closeConnection As Boolean)
        If closeConnection AndAlso m_Tcp IsNot Nothing Then m_Tcp.Close()
    End Sub

    Private Sub ReceiveLoop()
        Try
            Dim s As NetworkStream = m_Tcp.GetStream()
            Do
                Dim channel As Byte
                Dim data As Byte() = ReadFrame(s, channel)
                If data Is Nothing Then Exit Do
                If m_Callback IsNot Nothing Then m_Callback(data, channel)
            Loop
        Catch
        Finally
            m_Tcp.Close()
            m_Running = False
        End Try
    End Sub

    Public Shared Sub WriteFrame(ByVal s As Stream, ByVal channel As Byte, ByVal data As Byte())
        Dim head(4) As Byte
        head(0) = channel
        BitConverter.GetBytes(data.Length).CopyTo(head, 1)
        s.Write(head, 0, 5)
        s.Write(data, 0, data.Length)
        s.Flush()
    End Sub

    ''' <summary>Reads one frame; Nothing when the other side closed.</summary>
    Public Shared Function ReadFrame(ByVal s As Stream, ByRef channel As Byte) As Byte()
        Dim head As Byte() = ReadExactly(s, 5)
        If head Is Nothing Then Return Nothing
        channel = head(0)
        Return ReadExactly(s, BitConverter.ToInt32(head, 1))
    End Function

    Private Shared Function ReadExactly(ByVal s As Stream, ByVal count As Integer) As Byte()
        Dim buf(count - 1) As Byte
        Dim got As Integer = 0
        While got < count
            Dim n As Integer = s.Read(buf, got, count - got)
            If n <= 0 Then Return Nothing
            got += n
        End While
        Return buf
    End Function
End Class

Namespace Utilities
    ''' <summary>Holds the client it sends large arrays through; RTConfig only creates it.</summary>
    Public Class LargeArrayTransferHelper
        Private ReadOnly m_Client As Client

        Public Sub New(ByVal client As Client)
            m_Client = client
        End Sub
    End Class
End Namespace
