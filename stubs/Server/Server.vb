' Stand-in for the vendor's servers that IxreLin talks to, reached as the http_proxy on 127.0.0.1:
' plain-http requests arrive in absolute form, https ones as CONNECT host:443 and are answered over
' TLS. www.vendor.example and www.installer-vendor.example serve the files below the web root
' (root\host\path, a folder's index.html for a path ending in /). licensing.example, the licence
' server, always refuses: every request gets 403 Forbidden.
' Use: mono Server.exe PORT WEBROOT SERVER.PFX
Module Server
    Private _Root As String
    Private _Certificate As X509Certificate2

    Sub Main(args As String())
        _Root = args(1)
        _Certificate = New X509Certificate2(args(2), "")
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Task.Run(Sub() Serve(client))
        Loop
    End Sub

    Private Sub Serve(client As TcpClient)
        Try
            Using client
                Dim stream As Stream = client.GetStream()
                Dim head As String() = ReadHead(stream)
                Dim target As String = head(0).Split(" "c)(1)
                Dim host As String
                If head(0).StartsWith("CONNECT ") Then
                    host = target.Split(":"c)(0)
                    Send(stream, "HTTP/1.1 200 Connection established" & vbCrLf & vbCrLf)
                    Dim tls As New SslStream(stream)
                    tls.AuthenticateAsServer(_Certificate)
                    stream = tls
                    head = ReadHead(stream)
                    target = "https://" & host & head(0).Split(" "c)(1)
                End If
                Dim url As New Uri(target)
                host = url.Host
                ReadBody(stream, head)
                If host = "licensing.example" Then
                    Answer(stream, "403 Forbidden", New Byte() {})
                    Return
                End If
                Dim file As String = Path.Combine(_Root, host, Uri.UnescapeDataString(url.AbsolutePath).TrimStart("/"c))
                If url.AbsolutePath.EndsWith("/") Then file = Path.Combine(file, "index.html")
                If IO.File.Exists(file) Then
                    Answer(stream, "200 OK", IO.File.ReadAllBytes(file))
                Else
                    Answer(stream, "404 Not Found", New Byte() {})
                End If
            End Using
        Catch ex As EndOfStreamException
            ' A connection closed before its request, such as run.sh's check that the server is up.
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
        End Try
    End Sub

    ' Request line and header lines, up to the blank line.
    Private Function ReadHead(stream As Stream) As String()
        Dim text As New StringBuilder()
        Do Until text.ToString().EndsWith(vbCrLf & vbCrLf)
            Dim b As Integer = stream.ReadByte()
            If b < 0 Then Throw New EndOfStreamException("connection closed in the request head")
            text.Append(ChrW(b))
        Loop
        Return text.ToString().Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    Private Sub ReadBody(stream As Stream, head As String())
        Dim length As Integer = 0
        For Each line As String In head
            If line.StartsWith("Content-Length:", StringComparison.OrdinalIgnoreCase) Then length = CInt(line.Substring(15).Trim())
            If line.StartsWith("Expect:", StringComparison.OrdinalIgnoreCase) AndAlso line.ToLower().Contains("100-continue") Then
                Send(stream, "HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
            End If
        Next
        Dim buffer(length - 1) As Byte
        Dim read As Integer = 0
        Do While read < length
            Dim n As Integer = stream.Read(buffer, read, length - read)
            If n = 0 Then Exit Do
            read += n
        Loop
    End Sub

    Private Sub Answer(stream As Stream, status As String, body As Byte())
        Send(stream, $"HTTP/1.1 {status}{vbCrLf}Content-Length: {body.Length}{vbCrLf}Connection: close{vbCrLf}{vbCrLf}")
        stream.Write(body, 0, body.Length)
        stream.Flush()
    End Sub

    Private Sub Send(stream As Stream, text As String)
        Dim bytes As Byte() = Encoding.ASCII.GetBytes(text)
        stream.Write(bytes, 0, bytes.Length)
        stream.Flush()
    End Sub
End Module
