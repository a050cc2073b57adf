' Stand-in for the ip-api.com service: an HTTP server on loopback, reached through http_proxy.
' Usage: IpApiStub PORT ADDRESS_FILE TABLE_FILE
' For GET /json/?fields=… it answers the fields asked for: query, the address in ADDRESS_FILE, and countryCode,
' the country that TABLE_FILE ("range/bits CODE" lines) gives for the range holding it. Both files are read on every request.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Web

Module Program
    Sub Main(args As String())
        Dim listener As New TcpListener(IPAddress.Loopback, Integer.Parse(args(0)))
        listener.Start()
        Do
            Try
                Using client = listener.AcceptTcpClient(), stream = client.GetStream()
                    Dim reader As New StreamReader(stream, Encoding.ASCII)
                    Dim requestLine = reader.ReadLine()
                    If requestLine Is Nothing Then Continue Do ' a bare connection, as the start script's readiness probe makes
                    Dim target = requestLine.Split(" "c)(1)
                    While reader.ReadLine() <> ""
                    End While
                    Dim status = "200 OK", body As String
                    Try
                        body = Answer(New Uri(New Uri("http://ip-api.com"), target), args(1), args(2))
                    Catch ex As Exception
                        status = "500 Internal Server Error"
                        body = ex.Message
                    End Try
                    Dim content = Encoding.UTF8.GetBytes(body)
                    Dim head = Encoding.ASCII.GetBytes("HTTP/1.1 " & status & vbCrLf & "Content-Type: application/json; charset=utf-8" & vbCrLf &
                                                       "Content-Length: " & content.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                    stream.Write(head, 0, head.Length)
                    stream.Write(content, 0, content.Length)
                End Using
            Catch ex As Exception
                Console.Error.WriteLine("IpApiStub: " & ex.Message)
            End Try
        Loop
    End Sub

    Private Function Answer(url As Uri, addressFile As String, tableFile As String) As String
        If url.AbsolutePath.TrimEnd("/"c) <> "/json" Then Throw New InvalidOperationException("unknown path " & url.AbsolutePath)
        ' ip-api.com reports the public address the request comes from, but this stub reports the
        ' file's address to every caller.
        Dim address = File.ReadAllText(addressFile).Trim()
        Dim parts As New List(Of String)
        For Each field In (If(HttpUtility.ParseQueryString(url.Query)("fields"), "")).Split(","c)
            If field = "query" Then parts.Add("""query"":""" & address & """")
            If field = "countryCode" Then parts.Add("""countryCode"":""" & CountryOf(address, tableFile) & """")
        Next
        Return "{" & String.Join(",", parts) & "}"
    End Function

    Private Function CountryOf(address As String, tableFile As String) As String
        Dim ip As IPAddress = Nothing
        If Not IPAddress.TryParse(address, ip) Then Return ""
        For Each line In File.ReadAllLines(tableFile)
            Dim cells = line.Split(New Char() {" "c, vbTab}, StringSplitOptions.RemoveEmptyEntries)
            If cells.Length < 2 Then Continue For
            Dim range = cells(0).Split("/"c)
            Dim size = 1L << (32 - Integer.Parse(range(1)))
            If ToNumber(ip) \ size = ToNumber(IPAddress.Parse(range(0))) \ size Then Return cells(1)
        Next
        Return ""
    End Function

    Private Function ToNumber(ip As IPAddress) As Long
        Dim bytes = ip.GetAddressBytes()
        Return CLng(bytes(0)) << 24 Or CLng(bytes(1)) << 16 Or CLng(bytes(2)) << 8 Or bytes(3)
    End Function
End Module
