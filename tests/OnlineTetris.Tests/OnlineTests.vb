Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>Online talking to a TcpListener on this machine.</summary>
Public Class OnlineTests
    <Fact>
    Public Sub ConnectsFromOnlineTxtAndFramesMessagesByLf()
        ' Port 0 lets the system pick a free port, which the next line reads back.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        Dim file = Path.GetTempFileName()
        ' Online must connect to the port written in the file's second line, or AcceptTcpClient
        ' below would wait forever.
        IO.File.WriteAllLines(file, {"127.0.0.1", "1/" & port})
        Dim tcp As New Online(file, 2)
        Using peer = listener.AcceptTcpClient(), stream = peer.GetStream()
            tcp.SendMessage("LIST")
            Dim buffer(99) As Byte
            Dim got = stream.Read(buffer, 0, 100)
            Assert.Equal("LIST" & vbLf, Encoding.UTF8.GetString(buffer, 0, got))

            Dim send = Sub(text As String)
                           Dim bytes = Encoding.UTF8.GetBytes(text)
                           stream.Write(bytes, 0, bytes.Length)
                       End Sub
            ' The reply is split over two writes 300 ms apart and holds a CRLF, so only the final
            ' LF may end the message.
            send("ルーム1" & vbCrLf & "ab")
            Threading.Thread.Sleep(300)
            send("c" & vbLf)
            Assert.Equal("ルーム1" & vbCrLf & "abc", tcp.GetMessage())
        End Using
        ' Once the peer has closed, GetMessage is expected to give an empty string.
        Assert.Equal("", tcp.GetMessage())
        tcp.Close()
        listener.Stop()
        IO.File.Delete(file)
    End Sub
End Class
