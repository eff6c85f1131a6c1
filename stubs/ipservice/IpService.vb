' Stand-in for the external address service at http://www.whatismyip.org/, which no machine here
' can reach. Usage: ipservice PORT FILE. It listens on 127.0.0.1:PORT and answers each HTTP request
' with the address written in FILE, read anew each time, so changing the file changes the address.
' dip-n reaches it with http_proxy=http://127.0.0.1:PORT, its URL unchanged.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Module IpService
    Sub Main(args As String())
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("Address service listening on 127.0.0.1:" & args(0))
        Do
            Using client = listener.AcceptTcpClient(), stream = client.GetStream()
                Dim reader As New StreamReader(stream)
                ' The request line and headers end with a blank line.
                Do While reader.ReadLine() <> ""
                Loop
                Dim body = Encoding.ASCII.GetBytes(File.ReadAllText(args(1)).Trim())
                Dim head = Encoding.ASCII.GetBytes("HTTP/1.0 200 OK" & vbCrLf & "Content-Type: text/plain" & vbCrLf &
                    "Content-Length: " & body.Length & vbCrLf & vbCrLf)
                stream.Write(head, 0, head.Length)
                stream.Write(body, 0, body.Length)
            End Using
        Loop
    End Sub
End Module
