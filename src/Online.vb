Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Public Class Online
    Dim Port As Integer
    Dim IP As String
    Dim tcp As TcpClient
    Dim ns As NetworkStream
    Dim enc As Encoding = Encoding.UTF8
    ''' <summary>
    ''' With Type False, the address comes from the first line of File and the port from its second
    ''' line; otherwise IPs and Ports are used directly, and either way the connection opens
    ''' immediately.
    ''' </summary>
    Sub New(Optional File As String = "", Optional player As Integer = 0, Optional Type As Boolean = False, Optional IPs As String = "", Optional Ports As Integer = 0)
        If Type = False Then
            Using sr = New StreamReader(File)
                IP = sr.ReadLine()
                Dim datas = sr.ReadLine()
                ' The second line holds slash-separated ports picked by 1-based player;
                ' "5000/5001" with player 2 gives 5001.
                Port = datas.Split("/")(player - 1)
            End Using
        Else
            IP = IPs
            Port = Ports
        End If
        tcp = New TcpClient(IP, Port)
        ns = tcp.GetStream()
        ' A Read or Write that stalls longer than ten seconds throws an IOException instead of
        ' blocking forever.
        ns.ReadTimeout = 10000
        ns.WriteTimeout = 10000
    End Sub
    Sub Close()
        tcp.Close()
        ns.Close()
    End Sub
    Function GetMessage() As String
        Dim ms = New MemoryStream()
        ' The bounds are inclusive, so this buffer holds 1043 bytes per read.
        Dim resBytes As Byte() = New Byte(1042) {}
        Dim resSize As Integer = 0
        ' Chunks accumulate until nothing more is waiting and the last chunk ends in byte 10 (LF),
        ' the terminator SendMessage appends.
        Do
            If Main.exits Then
                ' Empty means exit was requested or the peer closed.
                Return ""
            End If
            resSize = ns.Read(resBytes, 0, resBytes.Length)
            If resSize = 0 Then
                Console.WriteLine("ErrorOfRead")
                Return ""
            End If
            ms.Write(resBytes, 0, resSize)
        Loop While ns.DataAvailable OrElse resBytes(resSize - 1) <> 10

        ' GetBuffer may exceed the written data, so only ms.Length bytes are decoded.
        Dim resMsg As String = enc.GetString(ms.GetBuffer(), 0, CType(ms.Length, Integer))
        ms.Close()
        ' Only trailing LFs are stripped, so messages arriving together stay joined by inner LFs.
        resMsg = resMsg.TrimEnd(ControlChars.Lf)
        Return resMsg
    End Function
    Sub SendMessage(ByVal msg As String)
        ' The appended LF marks where GetMessage stops reading.
        Dim sendBytes As Byte() = enc.GetBytes(msg + ControlChars.Lf)
        ns.Write(sendBytes, 0, sendBytes.Length)
    End Sub
End Class
