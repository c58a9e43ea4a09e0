' Stand-in for the two outside feeds that Form1 reads and that can't be reached here: the gold and
' silver quote feed (TLS on 127.0.0.1:49234) and the exchange-rate calculator (HTTP on 127.0.0.1:80).
' Both answer from the text file given as the first argument, read again at each request; the
' second argument is the feed's certificate (.pfx, no password).
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Text.RegularExpressions
Imports System.Threading

Module QuoteStub
    Dim valuesFile As String

    Sub Main(args() As String)
        valuesFile = args(0)
        Dim cert As New X509Certificate2(args(1), "")
        Call New Thread(Sub() Serve(49234, cert)).Start()
        Serve(80, Nothing)
    End Sub

    Sub Serve(port As Integer, cert As X509Certificate2)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim worker As New Thread(Sub() Talk(client, cert))
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub

    ' Answers each request of a connection in turn, since the program reuses its connections.
    Sub Talk(client As TcpClient, cert As X509Certificate2)
        Try
            Using client
                Dim stream As Stream = client.GetStream()
                If cert IsNot Nothing Then
                    Dim ssl As New SslStream(stream)
                    ssl.AuthenticateAsServer(cert)
                    stream = ssl
                End If
                Dim reader As New StreamReader(stream)
                Do
                    Dim request As String = reader.ReadLine()
                    If request Is Nothing Then Exit Do
                    Do While reader.ReadLine() <> ""
                    Loop
                    Dim body As String = Answer(request.Split(" "c)(1))
                    Dim status As String = If(body Is Nothing, "404 Not Found", "200 OK")
                    If body Is Nothing Then body = "unknown: " & request
                    Dim bytes() As Byte = Text.Encoding.UTF8.GetBytes(
                        "HTTP/1.1 " & status & vbCrLf & "Content-Type: text/plain" & vbCrLf &
                        "Content-Length: " & Text.Encoding.UTF8.GetByteCount(body) & vbCrLf & vbCrLf & body)
                    stream.Write(bytes, 0, bytes.Length)
                    stream.Flush()
                Loop
            End Using
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try
    End Sub

    ' The body for a path, or Nothing for an unknown path, symbol or currency pair.
    Function Answer(path As String) As String
        Dim q As Match
        q = Regex.Match(path, "^/iphoneFeed/getQuote\?(.*&)?symbol=(\w+)")
        If q.Success Then
            Dim price As Decimal? = Lookup(q.Groups(2).Value)
            If price Is Nothing Then Return Nothing
            Return q.Groups(2).Value & "," & Now.ToString("yyyy-MM-dd HH:mm:ss") & "," & Format(price.Value)
        End If
        q = Regex.Match(Uri.UnescapeDataString(path), "^/ig/calculator\?(.*&)?q=([\d.]+)([A-Z]{3})=\?([A-Z]{3})")
        If q.Success Then
            Dim rate As Decimal? = Lookup(q.Groups(3).Value & q.Groups(4).Value)
            If rate Is Nothing Then Return Nothing
            Dim amount As Decimal = Decimal.Parse(q.Groups(2).Value, CultureInfo.InvariantCulture)
            Return "{lhs: """ & Format(amount) & " " & q.Groups(3).Value & """,rhs: """ &
                Format(amount * rate.Value) & " " & q.Groups(4).Value & """,error: """",icc: true}"
        End If
        Return Nothing
    End Function

    Function Lookup(name As String) As Decimal?
        For Each line As String In File.ReadAllLines(valuesFile)
            Dim fields() As String = line.Split({" "c, vbTab}, StringSplitOptions.RemoveEmptyEntries)
            If fields.Length = 2 AndAlso String.Equals(fields(0), name, StringComparison.OrdinalIgnoreCase) Then
                Return Decimal.Parse(fields(1), CultureInfo.InvariantCulture)
            End If
        Next
        Return Nothing
    End Function

    Function Format(value As Decimal) As String
        Return value.ToString(CultureInfo.InvariantCulture)
    End Function
End Module
