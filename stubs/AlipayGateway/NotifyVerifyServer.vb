' Stand-in for Alipay's notify_verify service (gateway.do?service=notify_verify&partner=...&notify_id=...),
' which pmAlipay.Recive asks whether a payment notice really came from Alipay. The real gateway cannot
' be reached here, so the host's config points its HTTP proxy at this small server on 127.0.0.1. The
' proxied request still names the gateway's host; any host name is accepted. As a payment service it
' answers "false" (not paid) unless the caller's own Verify call has registered that notify_id.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public Class NotifyVerifyServer

    Private ReadOnly _listener As TcpListener
    Private ReadOnly _verified As New HashSet(Of String)

    Public Sub New(ByVal port As Integer)
        _listener = New TcpListener(IPAddress.Loopback, port)
        _listener.Start()
        Dim worker As New Thread(AddressOf Serve)
        worker.IsBackground = True
        worker.Start()
    End Sub

    ''' <summary>From now on the notice with this notify_id is answered as genuine.</summary>
    Public Sub Verify(ByVal notifyID As String)
        SyncLock _verified
            _verified.Add(notifyID)
        End SyncLock
    End Sub

    Private Sub Serve()
        Do
            Dim client As TcpClient = _listener.AcceptTcpClient()
            ThreadPool.QueueUserWorkItem(AddressOf Answer, client)
        Loop
    End Sub

    Private Sub Answer(ByVal state As Object)
        Using client As TcpClient = CType(state, TcpClient)
            Dim stream As NetworkStream = client.GetStream()
            Dim reader As New StreamReader(stream, Encoding.ASCII)
            ' "GET http://host/cooperate/gateway.do?service=notify_verify&... HTTP/1.1", then headers.
            Dim requestLine As String = reader.ReadLine()
            Do While Not String.IsNullOrEmpty(reader.ReadLine())
            Loop
            Dim target As String = requestLine.Split(" "c)(1)
            Dim query As New Dictionary(Of String, String)
            For Each pair As String In target.Substring(target.IndexOf("?"c) + 1).Split("&"c)
                Dim parts As String() = pair.Split("="c)
                If parts.Length = 2 Then query(Uri.UnescapeDataString(parts(0))) = Uri.UnescapeDataString(parts(1))
            Next
            Dim genuine As Boolean
            SyncLock _verified
                genuine = query.ContainsKey("notify_id") AndAlso query.ContainsKey("service") AndAlso
                    query("service") = "notify_verify" AndAlso _verified.Contains(query("notify_id"))
            End SyncLock
            Dim body As Byte() = Encoding.ASCII.GetBytes(If(genuine, "true", "false"))
            Dim head As Byte() = Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Content-Type: text/plain" & vbCrLf &
                "Content-Length: " & body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
            stream.Write(head, 0, head.Length)
            stream.Write(body, 0, body.Length)
        End Using
    End Sub

End Class
