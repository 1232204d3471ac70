' A stand-in for the game's list server and match servers, not the real servers: it speaks only
' what OnlineTetris expects of them. Every message is UTF-8 text ending in LF.
' Command line, each optional: list port (5000), rooms (2), host handed out (127.0.0.1), and the
' SET values gravity (False), score, attack and fall multipliers (1, 1, 1).
' Room k's player ports are list port + 3k - 2 and + 3k - 1; list port + 3k tells the free place.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module GameServer
    Private ReadOnly Utf8 As New UTF8Encoding(False)
    Private Rooms As Room()
    Private Host As String
    Private SetLine As String

    Sub Main(args As String())
        Dim arg = Function(i As Integer, fallback As String) If(args.Length > i, args(i), fallback)
        Dim listPort = CInt(arg(0, "5000"))
        Host = arg(2, "127.0.0.1")
        SetLine = String.Join("/", "SET", arg(3, "False"), arg(4, "1"), arg(5, "1"), arg(6, "1"))
        Rooms = Enumerable.Range(1, CInt(arg(1, "2"))).Select(Function(k) New Room(k, listPort + 3 * k - 2)).ToArray()
        Listen(listPort, AddressOf ServeList)
        Console.WriteLine("list server on port " & listPort & ", " & Rooms.Length & " rooms, " & SetLine)
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>Accepts connections on port, each served by serve on a thread of its own.</summary>
    Private Sub Listen(port As Integer, serve As Action(Of TcpClient))
        Dim listener As New TcpListener(IPAddress.Any, port)
        listener.Start()
        Start(Sub()
                  Do
                      Dim client = listener.AcceptTcpClient()
                      Console.WriteLine("connection on port " & port & " from " & client.Client.RemoteEndPoint.ToString())
                      Start(Sub()
                                Try
                                    serve(client)
                                Catch ex As Exception
                                    Console.WriteLine("port " & port & ": " & ex.Message)
                                End Try
                            End Sub)
                  Loop
              End Sub)
    End Sub

    Private Sub Start(work As ThreadStart)
        Dim worker As New Thread(work) With {.IsBackground = True}
        worker.Start()
    End Sub

    ''' <summary>Writes msg and LF; a peer that has gone is left to its own reader to notice.</summary>
    Private Sub Send(client As TcpClient, msg As String)
        Dim bytes = Utf8.GetBytes(msg & vbLf)
        Try
            SyncLock client
                client.GetStream().Write(bytes, 0, bytes.Length)
            End SyncLock
        Catch ex As Exception
            Console.WriteLine("send failed: " & ex.Message)
        End Try
    End Sub

    ''' <summary>LIST, ATIPPORT/n and FINISH, until FINISH or the client closes.</summary>
    Private Sub ServeList(client As TcpClient)
        Using client
            Dim reader As New StreamReader(client.GetStream(), Utf8)
            Do
                Dim line = reader.ReadLine()
                If line Is Nothing OrElse line = "FINISH" Then Exit Do
                If line = "LIST" Then
                    Send(client, String.Concat(Rooms.Select(Function(r) r.Describe() & vbCrLf)))
                ElseIf line.StartsWith("ATIPPORT/") Then
                    Dim target = Rooms(CInt(line.Split("/"c)(1)))
                    Send(client, If(target.Fighting, "FIGHT", String.Join("/", Host, target.Port, target.Port + 1, target.Port + 2)))
                End If
            Loop
        End Using
    End Sub

    Private Class Room
        Public ReadOnly Number, Port As Integer
        Public Fighting As Boolean
        Private ReadOnly Players(1) As TcpClient

        Public Sub New(number As Integer, port As Integer)
            Me.Number = number
            Me.Port = port
            Listen(port, Sub(client) Play(client, 0))
            Listen(port + 1, Sub(client) Play(client, 1))
            Listen(port + 2, AddressOf TellPlace)
        End Sub

        Public Function Describe() As String
            SyncLock Me
                Return "ルーム" & Number & "  " & Players.Count(Function(p) p IsNot Nothing) & "/2人" & If(Fighting, "  対戦中", "")
            End SyncLock
        End Function

        Private Sub Log(msg As String)
            Console.WriteLine("room " & Number & ": " & msg)
        End Sub

        ''' <summary>0 while the first place is free, 1 while only the second is, 2 when both are taken.</summary>
        Private Sub TellPlace(client As TcpClient)
            Using client
                SyncLock Me
                    Send(client, If(Players(0) Is Nothing, "0", If(Players(1) Is Nothing, "1", "2")))
                End SyncLock
            End Using
        End Sub

        ''' <summary>Seats the player, starts the match once both are in, and passes its lines on.</summary>
        Private Sub Play(client As TcpClient, place As Integer)
            SyncLock Me
                If Players(place) IsNot Nothing Then
                    client.Close()
                    Return
                End If
                Players(place) = client
                Log("player " & (place + 1) & " joined")
                If Players(1 - place) IsNot Nothing Then
                    Fighting = True
                    Log("match started")
                    ' One write, so that a waiting client reads both at once: its wait loop looks for
                    ' START and would miss it if SET replaced it before the loop looked.
                    For Each player In Players
                        Send(player, "START" & vbLf & SetLine)
                    Next
                End If
            End SyncLock
            Start(Sub()
                      Do
                          SyncLock Me
                              If Fighting OrElse Players(place) IsNot client Then Return
                              Send(client, "ルーム" & Number & ": 対戦相手を待っています…")
                          End SyncLock
                          Thread.Sleep(3000)
                      Loop
                  End Sub)
            Try
                Dim reader As New StreamReader(client.GetStream(), Utf8)
                Dim line = reader.ReadLine()
                Do While line IsNot Nothing
                    Dim other = Players(1 - place)
                    If Fighting AndAlso other IsNot Nothing Then Send(other, line)
                    line = reader.ReadLine()
                Loop
            Catch ex As IOException
            End Try
            SyncLock Me
                client.Close()
                Players(place) = Nothing
                Log("player " & (place + 1) & " left")
                If Fighting AndAlso Players(1 - place) IsNot Nothing Then Send(Players(1 - place), "STOP")
                If Players(1 - place) Is Nothing Then
                    Fighting = False
                    Log("free")
                End If
            End SyncLock
        End Sub
    End Class
End Module
