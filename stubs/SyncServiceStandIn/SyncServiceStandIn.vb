' Sync-service stand-in (not the online sync service nor the ESM service): HTTPS on 127.0.0.1:443 with the
' certificate named at its start (stubs/stand-ins.sh makes it and has Mono trust it), serving the JSON
' operations that OnlineOrderImport posts to /V1OnlineSyncService/V1OnlineSyncService.svc/ and
' /ESMSyncService/V1OnlineSyncService.svc/: downloadorder, getordercount and deleteorder. The order lines
' come from a JSON file named at its start, read at every request:
' {"V1OnlineSyncService": {"<lSuppName>": [order lines]}, "ESMSyncService": {...}}; only deleteorder
' changes it. It also answers any request on a plain-HTTP port with 200, as a proxy that stands in for the
' internet that the program checks (http_proxy points at it).
' Usage: dotnet SyncServiceStandIn.dll ORDERS.json PROXY-PORT CERTIFICATE.pem KEY.pem
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Text.Json.Nodes

Module Program
    Private mOrdersFile As String
    Private mCertificate As X509Certificate2
    Private ReadOnly mFileLock As New Object

    Sub Main(args As String())
        mOrdersFile = Path.GetFullPath(args(0))
        Dim proxyPort As Integer = CInt(args(1))
        mCertificate = X509Certificate2.CreateFromPemFile(args(2), args(3))
        Listen(443, True)
        Listen(proxyPort, False)
        Console.WriteLine("Sync-service stand-in on https://127.0.0.1:443, proxy on 127.0.0.1:" & proxyPort & ", orders in " & mOrdersFile)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    Private Sub Listen(port As Integer, secure As Boolean)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Dim accept As New Threading.Thread(
            Sub()
                Do
                    Dim client As TcpClient = listener.AcceptTcpClient()
                    Threading.ThreadPool.QueueUserWorkItem(Sub(state) Serve(client, secure))
                Loop
            End Sub)
        accept.IsBackground = True
        accept.Start()
    End Sub

    Private Sub Serve(client As TcpClient, secure As Boolean)
        Try
            Using client
                Dim stream As Stream = client.GetStream()
                If secure Then
                    Dim tls As New SslStream(stream)
                    tls.AuthenticateAsServer(mCertificate)
                    stream = tls
                End If
                Dim requestLine As String = ReadLine(stream)
                Dim length As Integer = 0
                Dim line As String = ReadLine(stream)
                While line <> ""
                    If line.StartsWith("Content-Length:", StringComparison.OrdinalIgnoreCase) Then length = CInt(line.Substring(15).Trim())
                    If line.StartsWith("Expect:", StringComparison.OrdinalIgnoreCase) Then Write(stream, "HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
                    line = ReadLine(stream)
                End While
                Dim body(length - 1) As Byte
                stream.ReadExactly(body, 0, length)
                Dim status As String = "200 OK", reply As String = "OK"
                If secure Then
                    Dim target As String() = requestLine.Split(" "c)(1).Split("/"c)
                    reply = Operation(target(1), target(target.Length - 1), Encoding.UTF8.GetString(body))
                    If reply Is Nothing Then status = "404 Not Found" : reply = "{}"
                    Console.WriteLine(requestLine & " " & Encoding.UTF8.GetString(body) & " -> " & status)
                End If
                Dim content As Byte() = Encoding.UTF8.GetBytes(reply)
                Write(stream, "HTTP/1.1 " & status & vbCrLf & "Content-Type: application/json; charset=utf-8" & vbCrLf &
                      "Content-Length: " & content.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                stream.Write(content, 0, content.Length)
                stream.Flush()
            End Using
        Catch ex As Exception
            Console.WriteLine("stand-in: " & ex.Message)
        End Try
    End Sub

    Private Function ReadLine(stream As Stream) As String
        Dim line As New StringBuilder
        Dim b As Integer = stream.ReadByte()
        While b >= 0 AndAlso b <> 10
            If b <> 13 Then line.Append(ChrW(b))
            b = stream.ReadByte()
        End While
        Return line.ToString()
    End Function

    Private Sub Write(stream As Stream, text As String)
        Dim bytes As Byte() = Encoding.ASCII.GetBytes(text)
        stream.Write(bytes, 0, bytes.Length)
    End Sub

    'The order lines held for one supplier (lSuppName) of one service, and the service's answer.
    Private Function Operation(service As String, name As String, body As String) As String
        Dim request As JsonNode = JsonNode.Parse(body)
        Dim supplier As String = request("lSuppName").ToString()
        SyncLock mFileLock
            Dim orders As JsonObject = If(File.Exists(mOrdersFile), JsonNode.Parse(File.ReadAllText(mOrdersFile)).AsObject(), New JsonObject)
            Dim lines As JsonArray = TryCast(orders(service)?(supplier), JsonArray)
            If lines Is Nothing Then lines = New JsonArray
            Dim matching As List(Of JsonNode) = lines.Where(
                Function(l) name = "downloadorder" OrElse (l("OrderNo").ToString() = request("lOrdno").ToString() AndAlso
                    l("SmanId").ToString() = request("lSman").ToString() AndAlso l("Acno").ToString() = request("lAcno").ToString())).ToList()
            Select Case name
                Case "downloadorder"
                    Return New JsonObject From {{"downloadorderResult", lines.DeepClone()}}.ToJsonString()
                Case "getordercount"
                    Return New JsonObject From {{"getordercountResult", matching.Count}}.ToJsonString()
                Case "deleteorder"
                    For Each l As JsonNode In matching
                        lines.Remove(l)
                    Next
                    File.WriteAllText(mOrdersFile, orders.ToJsonString())
                    Return New JsonObject From {{"deleteorderResult", matching.Count}}.ToJsonString()
            End Select
        End SyncLock
        Return Nothing
    End Function
End Module
