' Runs a DxLib client for a two-player online falling-block match, driving a title menu, an
' options screen, a server list, matchmaking, the game loop and a result screen from one Main
' routine that moves between stages with labels and GoTo. Main reads the list server's address
' from Online.txt and makes one short LIST, ATIPPORT or FINISH exchange per connection, then
' connects to the chosen host and keeps that connection in tcp for the match. Background tasks
' read from tcp while the UI thread draws: the first fills writeList until the settings message
' arrives, and the second feeds each message into gameMino until exits is set.
' My.Settings.IsNormal is False only while a match runs, so a match that never reached the result
' screen is counted as a loss on the next start.
Imports System.IO
Imports System.Text
Imports DxLibDLL
Module Main
    ''' <summary>
    ''' The current connection; it is replaced many times, and during a match the game loop writes
    ''' to it while a background task reads from it.
    ''' </summary>
    Public tcp As Online
    Private gameMino As Mino
    ''' <summary>
    ''' Stops the game-message reader task; IfEnd also sets it when the window closes.
    ''' </summary>
    Public exits As Boolean
    ''' <summary>
    ''' Number of game-loop frames between state messages, read from the first line of
    ''' OnlineConfiger.txt.
    ''' </summary>
    Private ConstCycle As Integer
    ''' <summary>
    ''' Read from the second line of OnlineConfiger.txt.
    ''' </summary>
    Public ConstInfo As Integer
    Private BigFont1 As Integer
    Private DefaultFont1 As Integer
    Private BigFont3 As Integer
    Public BackGroundImage As Integer
    Public TitleImage As Integer
    ''' <summary>
    ''' This module only clears it before a match; the game loop ends the match as a win when it
    ''' becomes True.
    ''' </summary>
    Public GameOverOP As Boolean
    Public PlayerName As String
    Public Player2Name As String
    ''' <summary>
    ''' The "/"-separated ATIPPORT reply: index 0 is the host, 1 and 2 are the match ports, and 3 is
    ''' the port that is asked which of those to use.
    ''' </summary>
    Private IPPortArr As String()
    Public Texture As String
    ''' <summary>
    ''' Text is centred as (ScreenX - width) / 2, so a 200-pixel string starts at x 322.
    ''' </summary>
    Public Const ScreenX = 844, ScreenY = 658
    Sub Main()
        Randomize()
        'DxLibの設定
        DX.SetGraphMode(ScreenX, ScreenY, 32)
        DX.ChangeWindowMode(1)
        DX.SetWindowText("OnlineOthello")

        ' The graph mode, window mode and title are set before this call so that the window opens
        ' with them; -1 means initialisation failed.
        If DX.DxLib_Init() = -1 Then
            MsgBox("Dxlibの初期化に失敗しました。他のDxlibアプリを閉じてください。", MsgBoxStyle.Exclamation)
            End
        End If

        PlayerName = "Empty"
        Player2Name = "Empty"

        ' Three font handles at sizes 30, 20 and 50, used for menus, status text and the result
        ' banner.
        BigFont1 = DX.CreateFontToHandle("遊ゴシック", 30, 8, DX.DX_FONTTYPE_ANTIALIASING_8X8)
        DefaultFont1 = DX.CreateFontToHandle("遊ゴシック", 20, 8, DX.DX_FONTTYPE_ANTIALIASING_8X8)
        BigFont3 = DX.CreateFontToHandle("遊ゴシック", 50, 8, DX.DX_FONTTYPE_ANTIALIASING_8X8)

        ' The setting names a subfolder of Image, and both pictures load from Image\<Texture>\.
        Texture = My.Settings.Texture
        BackGroundImage = DX.LoadGraph(AppPath() & "\Image\" & Texture & "\BackGroundImage.bmp")
        TitleImage = DX.LoadGraph(AppPath() & "\Image\" & Texture & "\Title.bmp")


' The server list jumps back here when its first row is chosen.
TitleSTART:
        'ゲームスタートの描画
        Dim SizeYArr(3) As Integer
        Dim SizeXArr(3) As Integer
        Dim DrawX(3) As Integer
        Dim DrawY(3) As Integer
        Dim Str(3) As String
        Str(1) = "サーバーリスト"
        Str(2) = "オプション"
        Str(3) = "終了"

        For i As Integer = 1 To 3
            SizeYArr(i) = 30
            SizeXArr(i) = DX.GetDrawStringWidthToHandle(Str(i), -1, BigFont1)
            ' 422 is half of ScreenX, so a 150-pixel label starts at 347; the rows sit at y 300,
            ' 340 and 380.
            DrawX(i) = 422 - SizeXArr(i) / 2
            DrawY(i) = 300 + i * 40 - 40
        Next

        Do
            IfEnd()
            DX.ClearDrawScreen()
            DX.DrawGraph(0, 0, BackGroundImage, 0)
            DX.DrawGraph(211, 150, TitleImage, 1)
            ' VB's / divides as floating point and CInt rounds, so 2 wins and 1 loss show 67%; with
            ' no match played yet the rate is 0%.
            DX.DrawStringToHandle(0, 0, "あなたの勝率:" & If(My.Settings.Win + My.Settings.Lose = 0, 0, CInt(My.Settings.Win / (My.Settings.Win + My.Settings.Lose) * 100)) & "%", DX.GetColor(255, 255, 255), BigFont1)
            Dim MousePointX As Integer
            Dim MousePointY As Integer
            DX.GetMousePoint(MousePointX, MousePointY)

            ' Stays 0 when the cursor is over no item, so a click then does nothing.
            Dim Number As Integer = 0
            For i As Integer = 1 To 3
                ' The comparisons are strict, so the item's exact edge pixels do not count as a
                ' hit.
                If MousePointX > DrawX(i) And MousePointX < DrawX(i) + SizeXArr(i) And MousePointY > DrawY(i) And MousePointY < DrawY(i) + SizeYArr(i) Then
                    Select Case i
                        Case 1
                            DX.DrawStringToHandle(DrawX(i), DrawY(i), Str(i), DX.GetColor(255, 255, 0), BigFont1)
                        Case 2
                            DX.DrawStringToHandle(DrawX(i), DrawY(i), Str(i), DX.GetColor(0, 255, 0), BigFont1)
                        Case 3
                            DX.DrawStringToHandle(DrawX(i), DrawY(i), Str(i), DX.GetColor(0, 255, 255), BigFont1)
                    End Select
                    Number = i
                Else
                    DX.DrawStringToHandle(DrawX(i), DrawY(i), Str(i), DX.GetColor(255, 255, 255), BigFont1)
                End If
            Next
            ' GetMouseInput reports the buttons currently held, and it is checked again on every
            ' 20 ms frame.
            If DX.GetMouseInput() Then
                Select Case Number
                    Case 1
                        Exit Do
                    Case 2
                        OptionSelect()
                    Case 3
                        DX.DxLib_End()
                        End
                End Select
            End If
            DX.WaitTimer(20)
        Loop
' Reached after the title menu, and again when the chosen host answers that it is busy.
BeforStart:
        ' Each line is "key*value" and only the text after the first '*' is used; a line without
        ' '*' makes the index throw, and a non-numeric value makes the Integer conversion throw.
        Using sr As StreamReader = New StreamReader(AppPath() & "\OnlineConfiger.txt")
            ConstCycle = sr.ReadLine().Split("*")(1)
            ConstInfo = sr.ReadLine().Split("*")(1)
            PlayerName = sr.ReadLine().Split("*")(1)
        End Using

        ' IsNormal is still False only if the last match never reached the result screen; that
        ' match is counted as a loss once Enter is pressed.
        If Not My.Settings.IsNormal Then
            Do
                IfEnd()
                DX.ClearDrawScreen()
                DX.DrawGraph(0, 0, BackGroundImage, 0)
                DX.DrawStringToHandle(0, 0, "前回のマッチが異常に終了させました。" & vbCrLf & "続けるにはエンターキーを押してください。", DX.GetColor(255, 255, 255), BigFont1)
                If DX.CheckHitKey(DX.KEY_INPUT_RETURN) Then
                    My.Settings.Lose += 1
                    Exit Do
                End If
                DX.WaitTimer(20)
            Loop
        End If
        My.Settings.IsNormal = True

        My.Settings.Save()

        Dim Choose As Boolean = False
        ' Online.txt holds the list server's IP and port (OptionSelect writes them); each list
        ' query sends LIST, reads one reply, then sends FINISH and closes.
        tcp = New Online(AppPath() & "\Online.txt", 1, False, "", 0)
        tcp.SendMessage("LIST")
LIstTargetServer:
        ' The "戻る" line goes first, so row 0 means back and server k sits at row k, which is why
        ' ATIPPORT later sends count - 1.
        Dim writeList As String = "戻る" & vbCrLf & tcp.GetMessage()
        tcp.SendMessage("FINISH")
        tcp.Close()

        DX.ClearDrawScreen()
        DX.DrawGraph(0, 0, BackGroundImage, 0)
        DX.WaitTimer(1000)

        Dim count As Integer = 0

        Dim NoDown As Boolean = False
        Dim NoUP As Boolean = False

        Do
            IfEnd()
            DX.ClearDrawScreen()
            DX.DrawGraph(0, 0, BackGroundImage, 0)
            DX.DrawStringToHandle(0, 0, "サーバーリスト", DX.GetColor(255, 255, 255), BigFont1)
            DX.DrawStringToHandle(50, 100, writeList, DX.GetColor(255, 255, 255), BigFont1)
            ' Rows are 32 pixels apart starting at y 100, so with count 2 the arrow is drawn at y
            ' 164.
            DX.DrawStringToHandle(0, count * 32 + 100, "→", DX.GetColor(0, 255, 255), BigFont1)

            'F5でリストの更新
            If DX.CheckHitKey(DX.KEY_INPUT_F5) Then
                If Not Choose Then
                    tcp = New Online(AppPath() & "\Online.txt", 1, False, "", 0)
                    tcp.SendMessage("LIST")
                    writeList = "戻る" & vbCrLf & tcp.GetMessage()
                    tcp.SendMessage("FINISH")
                    tcp.Close()
                    Choose = True
                End If
            Else
                Choose = False
            End If

            Dim x As Integer, y As Integer
            DX.GetMousePoint(x, y)
            ' i runs up to the number of Cr characters minus 1, so "戻る\r\nA\r\nB\r\n" gives hover
            ' rows 0 to 2. Hovering sets count on every frame, which overrides arrow-key moves
            ' while the cursor rests on a row.
            For i As Integer = 0 To UBound(writeList.Split(ControlChars.Cr)) - 1
                If y >= i * 32 + 100 And y <= (i * 32) + 32 + 100 Then
                    count = i
                    Exit For
                End If
            Next

            'UPキーに反応するテキストボックス
            If DX.CheckHitKey(DX.KEY_INPUT_UP) AndAlso count > 0 Then
                If Not NoUP Then
                    count -= 1
                    NoUP = True
                End If
            Else
                NoUP = False
            End If
            'DOWNキーに反応するテキストボックス
            If DX.CheckHitKey(DX.KEY_INPUT_DOWN) AndAlso count < CountChar(writeList, ControlChars.Cr) - 1 Then
                If Not NoDown Then
                    count += 1
                    NoDown = True
                End If
            Else
                NoDown = False
            End If
            'Enterキーに反応するテキストボックス
            If DX.CheckHitKey(DX.KEY_INPUT_RETURN) Or DX.GetMouseInput() Then
                If count = 0 Then
                    'とくに何もなし、では戻る
                    DX.ClearDrawScreen()
                    DX.DrawGraph(0, 0, BackGroundImage, 0)
                    DX.WaitTimer(1000)
                    GoTo TitleSTART
                Else
                    'ターゲットのオンラインからip入手
                    tcp = New Online(AppPath() & "\Online.txt", 1, False, "", 0)
                    tcp.SendMessage("ATIPPORT/" & count - 1)
                    Dim TargetIPPort As String = tcp.GetMessage()
                    tcp.SendMessage("FINISH")
                    tcp.Close()
                    ' "FIGHT" marks a host that is already in a match; any other reply is split on
                    ' "/" into IPPortArr.
                    If TargetIPPort = "FIGHT" Then
                        MsgBox("エラー:現在マッチ中です。", MsgBoxStyle.Exclamation)
                    Else
                        IPPortArr = TargetIPPort.Split("/")
                        Exit Do
                    End If

                End If
            End If
            DX.WaitTimer(20)
        Loop


        ' The host's port in field 3 answers with an integer choice. 0 connects to the port in
        ' field 1 and 1 to the port in field 2; 2 shows the busy message and restarts at
        ' BeforStart.
        tcp = New Online("", 0, True, IPPortArr(0), IPPortArr(3))
        Dim WaitChoice As Integer = tcp.GetMessage()
        tcp.Close()
Selecter:
        Select Case WaitChoice
            Case 0
                tcp = New Online("", 0, True, IPPortArr(0), IPPortArr(1))
                GoTo AfterStart
            Case 1
                tcp = New Online("", 0, True, IPPortArr(0), IPPortArr(2))
                GoTo AfterStart
            Case 2
                MsgBox("エラー:現在マッチ中です。", MsgBoxStyle.Exclamation)
            Case Else
                GoTo AfterStart
        End Select

        GoTo BeforStart
AfterStart:

        ' The game state is created fresh for each match, from the application folder.
        gameMino = New Mino(AppPath())

        ' Saved before play so that a crash or forced close is counted as a loss on the next
        ' start.
        My.Settings.IsNormal = False
        My.Settings.Save()

        ' ChangeHolds and ChangeAttacks let a held key act once; KeyCount paces the movement keys;
        ' TimeCount and Cycle count frames for sending and falling.
        Dim ChangeHolds As Boolean = False
        Dim ChangeAttacks As Boolean = False
        Dim TimeCount As Integer = 0
        Dim KeyCount As Integer = 0
        Dim Cycle As Integer = 0

        Dim FinishTarget As Boolean = True

        ' Until FinishTarget is cleared or a message holds "SET", each incoming message replaces
        ' writeList. The two wait loops below poll it for "START" and then for "SET"; stopping at
        ' "SET" leaves the game's messages to the reader below.
        Task.Run(
                Sub()
                    Do While FinishTarget
                        writeList = tcp.GetMessage()
                        If writeList.IndexOf("SET") <> -1 Then Exit Do
                    Loop
                    Console.WriteLine("finish for waiting")
                End Sub
            )

        ' Redraws whatever writeList holds until a message containing "START" arrives.
        Do
            IfEnd()
            DX.ClearDrawScreen()
            DX.DrawGraph(0, 0, BackGroundImage, 0)
            DX.DrawStringToHandle(0, 0, writeList, DX.GetColor(255, 255, 255), DefaultFont1)
            If writeList.IndexOf("START") <> -1 Then
                GoTo EndWait
            End If
        Loop
EndWait:
        Do
            IfEnd()
            DX.ClearDrawScreen()
            DX.DrawGraph(0, 0, BackGroundImage, 0)
            DX.DrawStringToHandle(0, 0, "設定を取得中:" & writeList, DX.GetColor(255, 255, 255), DefaultFont1)
            If writeList.IndexOf("SET") <> -1 Then
                ' A message such as "SET/True/1/1/2" gives Gravity True, ScoreMag 1, AttackMag 1
                ' and FallMag 2; fields 1 to 4 are read by position.
                gameMino.Gravity = CBool(writeList.Split("/")(1))
                gameMino.ScoreMag = writeList.Split("/")(2)
                gameMino.AttackMag = writeList.Split("/")(3)
                gameMino.FallMag = writeList.Split("/")(4)
                Exit Do
            End If
        Loop

        ' The first reader task has already stopped at "SET", so from here the game reader below
        ' is the only one reading tcp.
        FinishTarget = False
        GameOverOP = False
        gameMino.GameOver = False

        exits = False
        Task.Run(
            Sub()
                Do While exits = False
                    Try
                        ' Exceptions are swallowed so that a bad message does not end the reader
                        ' loop.
                        gameMino.TCPcharacterToVar(tcp.GetMessage())
                    Catch ex As Exception

                    End Try
                Loop
                Console.WriteLine("finish for exits")
            End Sub
            )

        'ゲームスタートのメインループ
        Do
            IfEnd()
            DX.ClearDrawScreen()
            DX.DrawGraph(0, 0, BackGroundImage, 0)
            gameMino.Draw(20, 20, True)
            gameMino.Draw(392, 20, False)

            ' KeyCount falls by 1 each frame and each action resets it to 10. Left and right wait
            ' until it reaches 0 (10 frames), rotate until -10 (20 frames) and down until 5 (5
            ' frames).
            TimeCount += 1
            KeyCount -= 1

            If (DX.CheckHitKey(DX.KEY_INPUT_LEFT) Or DX.CheckHitKey(DX.KEY_INPUT_A)) And KeyCount <= 0 Then
                KeyCount = 10
                gameMino.SpraitLeft()
            End If
            If (DX.CheckHitKey(DX.KEY_INPUT_RIGHT) Or DX.CheckHitKey(DX.KEY_INPUT_D)) And KeyCount <= 0 Then
                KeyCount = 10
                gameMino.SpraitRight()
            End If
            If (DX.CheckHitKey(DX.KEY_INPUT_UP) Or DX.CheckHitKey(DX.KEY_INPUT_W)) And KeyCount <= -10 Then
                KeyCount = 10
                gameMino.Rotate()
            End If
            If (DX.CheckHitKey(DX.KEY_INPUT_DOWN) Or DX.CheckHitKey(DX.KEY_INPUT_S)) And KeyCount <= 5 Then
                KeyCount = 10
                gameMino.SpraitDown()
            End If

            'Hold処理
            If DX.CheckHitKey(DX.KEY_INPUT_BACKSLASH) Or DX.CheckHitKey(DX.KEY_INPUT_Q) Then
                If Not ChangeHolds Then
                    ChangeHolds = True
                    Dim SpraitBuffer As Integer(,) = gameMino.HoldSprait
                    gameMino.HoldSprait = gameMino.Sprait
                    If gameMino.Holds Then
                        gameMino.Sprait = SpraitBuffer
                    Else
                        gameMino.Holds = True
                        gameMino.NewSprait(False)
                    End If
                End If
            Else
                ChangeHolds = False
            End If

            'サーバーにデータ送信
            If TimeCount >= ConstCycle Then
                TimeCount = 0
                tcp.SendMessage(gameMino.TCPcharacter(False))
            End If

            '待機処理
            If DX.CheckHitKey(DX.KEY_INPUT_T) And Not gameMino.ChatBoolean Then
                gameMino.ChatBoolean = True
                DX.DeleteKeyInput(gameMino.ChatHandle)
                gameMino.ChatHandle = DX.MakeKeyInput(50, 0, 0, 0)
                DX.SetActiveKeyInput(gameMino.ChatHandle)
            End If

            'GameOverか確認なさい！
            If gameMino.GameOver Then
                tcp.SendMessage(gameMino.TCPcharacter(False))
                Exit Do
            ElseIf GameOverOP Then
                tcp.SendMessage(gameMino.TCPcharacter(True))
                Exit Do
            ElseIf gameMino.ErrorStop Then
                gameMino.GameOver = False
                GameOverOP = False
                Exit Do
            End If

            '攻撃ボタン処理
            ' ChangeAttacks allows one attack per key press, as ChangeHolds does for hold.
            If DX.CheckHitKey(DX.KEY_INPUT_1) And gameMino.Score >= 10000 And Not ChangeAttacks Then
                ' Key 1 costs 10000 points, adds 8 to AttackBuffer and stamps AttackID with Timer,
                ' the seconds since midnight.
                gameMino.AttackBuffer += 8
                gameMino.AttackID = Timer
                gameMino.Score -= 10000
            End If

            If DX.CheckHitKey(DX.KEY_INPUT_2) And gameMino.Score >= 7000 And Not ChangeAttacks Then
                ' Each pass copies every cell from the clone at first index ix-1 to ix, for first
                ' index 1 to 21 and second index 2 to 11. After four passes, the cells that were
                ' at 0 to 17 sit at 4 to 21, and index 0's contents fill 1 to 3.
                Dim boardBuf As Integer(,)
                For i As Integer = 1 To 4
                    boardBuf = gameMino.Board.Clone()
                    For ix As Integer = 1 To 21
                        For jy As Integer = 2 To 11
                            gameMino.Board(ix, jy) = boardBuf(ix - 1, jy)
                        Next
                    Next
                Next
                gameMino.Score -= 7000
            End If
            If DX.CheckHitKey(DX.KEY_INPUT_3) And gameMino.Score >= 2000 And Not ChangeAttacks Then
                ' Key 3 lowers AttackYou by 2 and floors it at 0, so 1 becomes 0.
                gameMino.AttackYou -= 2
                If gameMino.AttackYou < 0 Then
                    gameMino.AttackYou = 0
                End If
                gameMino.Score -= 2000
            End If
            ChangeAttacks = DX.CheckHitKey(DX.KEY_INPUT_1) Or DX.CheckHitKey(DX.KEY_INPUT_2) Or DX.CheckHitKey(DX.KEY_INPUT_3)


            ' Line clearing is checked on every frame, after the input has been applied.
            gameMino.LineClear()

            Cycle += 1
            ' With FallMag 1 the piece drops on every 67th frame; with FallMag 2 the limit is
            ' 33.33, so it drops on every 34th frame.
            If Cycle >= 66.66666666666667 / gameMino.FallMag Then
                Cycle = 0
                gameMino.SpraitDown()
            End If

            DX.WaitTimer(8)
        Loop
        ' Stops the game reader. The result text defaults to an abnormal end; a game-over records
        ' a loss and an opponent game-over records a win.
        exits = True
        FinishTarget = False
        Dim FinishString As String = "マッチが異常終了。"
        If gameMino.GameOver Then
            FinishString = "あなたの負けです。"
            My.Settings.Lose += 1
        End If
        If GameOverOP Then
            FinishString = "あなたの勝ちです。"
            My.Settings.Win += 1
        End If
        My.Settings.IsNormal = True
        My.Settings.Save()
        DX.ClearDrawScreen()
        DX.DrawGraph(0, 0, BackGroundImage, 0)
        IfEnd()
        ' The final state is sent five times, 400 ms apart.
        For i As Integer = 1 To 5
            tcp.SendMessage(gameMino.TCPcharacter(GameOverOP))
            DX.WaitTimer(400)
        Next
        Do
            IfEnd()
            DX.ClearDrawScreen()
            DX.DrawGraph(0, 0, BackGroundImage, 0)
            DX.DrawStringToHandle(230, 270, FinishString, DX.GetColor(255, 255, 255), BigFont3)
            DX.DrawStringToHandle(300, 400, "クリックでアプリを終わる", DX.GetColor(255, 255, 255), DefaultFont1)
            If DX.GetMouseInput() Then
                Exit Do
            End If
            DX.WaitTimer(20)
        Loop

        DX.ClearDrawScreen()
        DX.DrawGraph(0, 0, BackGroundImage, 0)
        IfEnd()
        DX.WaitTimer(2000)
        ' The match connection is closed only after the result screen and a 2-second pause.
        tcp.Close()

    End Sub
    ''' <summary>
    ''' Loads the list server's IP and port from Online.txt and the player name from the third line
    ''' of OnlineConfiger.txt, then lets the user edit them and the texture. Nothing is written
    ''' until Save is chosen: it rewrites both files, keeps the first two config lines unchanged and
    ''' reloads the images. Close returns to the title and discards unsaved edits.
    ''' </summary>
    Private Sub OptionSelect()
Option0:
        Dim UserName As String
        Dim ServerIP As String
        Dim ServerPort As Integer
        Dim BackTexture As String


        Dim DrawStr(6) As String
        Dim DrawX(6) As Integer
        Dim DrawY(6) As Integer
        Dim SizeXArr(6) As Integer
        Dim SizeYArr(6) As Integer

        Dim MousePointX As Integer
        Dim MousePointY As Integer

        Dim StrServer(2) As String
        Dim StrServerConfig(2) As String
        Using sr As StreamReader = New StreamReader(AppPath() & "\Online.txt")
            StrServer(1) = sr.ReadLine()
            StrServer(2) = sr.ReadLine()
        End Using
        Using sr As StreamReader = New StreamReader(AppPath() & "\OnlineConfiger.txt")
            StrServerConfig(1) = sr.ReadLine()
            StrServerConfig(2) = sr.ReadLine()
            PlayerName = sr.ReadLine().Split("*")(1)
        End Using

        UserName = PlayerName
        ServerIP = StrServer(1)
        ' Implicit conversion, so a non-numeric port line in Online.txt throws here.
        ServerPort = StrServer(2)

        BackTexture = My.Settings.Texture


        ' Index 0 is the heading, 1 to 4 are editable fields, 5 is save and 6 is close.
        DrawStr(0) = "設定"                   '0
        DrawStr(1) = "　　 ユーザーネーム:" & UserName
        DrawStr(2) = "　リストサーバー IP:" & ServerIP
        DrawStr(3) = "リストサーバー Port:" & ServerPort
        DrawStr(4) = "　　　　 テクスチャ:" & BackTexture
        DrawStr(5) = " 保存 "
        DrawStr(6) = "閉じる"

        '表示させるテキストのフォントサイズの設定
        SizeYArr(0) = 30

        'テキストの個数分
        'Strがなんバイト必要かを計算しSizeXArrにセット
        SizeXArr(0) = DX.GetDrawStringWidthToHandle(DrawStr(0), -1, BigFont1)
        '表示する位置のYをセット
        DrawY(0) = 0
        '表示する位置のXをStr分の何バイトからずらせるかを計算しDrawXにセット
        DrawX(0) = (ScreenX - SizeXArr(0)) / 2

        SizeYArr(5) = 30
        SizeXArr(5) = DX.GetDrawStringWidthToHandle(DrawStr(5), -1, BigFont1)
        DrawY(5) = 500
        DrawX(5) = 200

        SizeYArr(6) = 30
        SizeXArr(6) = DX.GetDrawStringWidthToHandle(DrawStr(6), -1, BigFont1)
        DrawY(6) = 500
        ' The close label's right edge sits at x 644.
        DrawX(6) = 644 - DX.GetDrawStringWidthToHandle(DrawStr(6), -1, BigFont1)

        For i As Integer = 1 To 4
            SizeYArr(i) = 30
            SizeXArr(i) = DX.GetDrawStringWidthToHandle(DrawStr(i), -1, BigFont1)
            ' The fields sit at y 140, 180, 220 and 260.
            DrawY(i) = i * 40 + 100
            DrawX(i) = 122
        Next


Option1:
        'DxLib描画関係スタート

        Do
            IfEnd()
            DX.GetMousePoint(MousePointX, MousePointY)
            DX.ClearDrawScreen()
            DX.DrawGraph(0, 0, BackGroundImage, 0)
            Dim Number As Integer = 0
            For i As Integer = 0 To 6
                'カーソルが範囲内なら
                If MousePointX > DrawX(i) And MousePointX < DrawX(i) + SizeXArr(i) And MousePointY > DrawY(i) And MousePointY < DrawY(i) + SizeYArr(i) Then
                    Select Case i
                        Case 0
                            DX.DrawStringToHandle(DrawX(i), DrawY(i), DrawStr(i), DX.GetColor(255, 255, 255), BigFont1)
                        Case 1
                            DX.DrawStringToHandle(DrawX(i), DrawY(i), DrawStr(i), DX.GetColor(0, 255, 255), BigFont1)
                        Case 2
                            DX.DrawStringToHandle(DrawX(i), DrawY(i), DrawStr(i), DX.GetColor(255, 0, 255), BigFont1)
                        Case 3
                            DX.DrawStringToHandle(DrawX(i), DrawY(i), DrawStr(i), DX.GetColor(255, 255, 0), BigFont1)
                        Case 4
                            DX.DrawStringToHandle(DrawX(i), DrawY(i), DrawStr(i), DX.GetColor(0, 255, 0), BigFont1)
                        Case 5
                            DX.DrawStringToHandle(DrawX(i), DrawY(i), DrawStr(i), DX.GetColor(255, 0, 0), BigFont1)
                        Case 6
                            DX.DrawStringToHandle(DrawX(i), DrawY(i), DrawStr(i), DX.GetColor(0, 0, 255), BigFont1)
                    End Select
                    Number = i
                Else
                    DX.DrawStringToHandle(DrawX(i), DrawY(i), DrawStr(i), DX.GetColor(255, 255, 255), BigFont1)
                End If
            Next

            If DX.GetMouseInput() Then
                Select Case Number
                    Case 1
                        Dim strGet As String = StrInput("ユーザーネーム", "新しい名前を入力してください。")
                        ' Only a "get/" reply changes the value. Anything after a second "/" is
                        ' dropped, so the input "a/b" stores "a".
                        If strGet.Split("/")(0) = "get" Then
                            UserName = strGet.Split("/")(1)
                            DrawStr(1) = "　　 ユーザーネーム:" & UserName
                        End If
                    Case 2
                        Dim strGet As String = StrInput("リストサーバー IP", "リストサーバーのIPアドレスを入力してください。")
                        If strGet.Split("/")(0) = "get" Then
                            ServerIP = strGet.Split("/")(1)
                            DrawStr(2) = "　リストサーバー IP:" & ServerIP
                        End If
                    Case 3
                        Dim strGet As String = StrInput("リストサーバー Port", "リストサーバーのPort番号を入力してください。")
                        If strGet.Split("/")(0) = "get" Then
                            Dim NewPort As Integer
                            ' A port that is not a number leaves the previous value in place.
                            If Integer.TryParse(strGet.Split("/")(1), NewPort) Then ServerPort = NewPort
                            DrawStr(3) = "リストサーバー Port:" & ServerPort
                        End If
                    Case 4
                        Dim strGet As String

                        Dim writeStrGet As String = vbCrLf
                        Dim lists As New List(Of String)
                        ' The allowed textures are the subfolder names of Image. The prompt
                        ' repeats until one of them is typed exactly; cancelling also repeats it.
                        For Each line In Directory.GetDirectories(AppPath() & "\Image", "*", SearchOption.TopDirectoryOnly)
                            writeStrGet = writeStrGet & "・" & Path.GetFileName(line) & vbCrLf
                            lists.Add(Path.GetFileName(line))
                        Next
Textureize:
                        strGet = StrInput("テクスチャ", "下記のものから選択" & writeStrGet)
                        If strGet.Split("/")(0) = "get" Then
                            If lists.IndexOf(strGet.Split("/")(1)) <> -1 Then
                                BackTexture = strGet.Split("/")(1)
                                DrawStr(4) = "　　　　 テクスチャ:" & BackTexture
                            Else
                                GoTo Textureize
                            End If
                        Else
                            GoTo Textureize
                        End If
                    Case 5
                        ' The first two config lines are written back as read, so the cycle and
                        ' info values survive a save.
                        Using sw As StreamWriter = New StreamWriter(AppPath() & "\Online.txt")
                            sw.WriteLine(ServerIP)
                            sw.WriteLine(ServerPort)
                        End Using
                        Using sw As StreamWriter = New StreamWriter(AppPath() & "\OnlineConfiger.txt")
                            sw.WriteLine(StrServerConfig(1))
                            sw.WriteLine(StrServerConfig(2))
                            sw.WriteLine("Name*" & UserName)
                        End Using

                        My.Settings.Texture = BackTexture
                        My.Settings.Save()
                        Texture = BackTexture
                        ' The images are freed and reloaded so the new texture applies at once.
                        DX.DeleteGraph(BackGroundImage)
                        DX.DeleteGraph(TitleImage)
                        BackGroundImage = DX.LoadGraph(AppPath() & "\Image\" & Texture & "\BackGroundImage.bmp")
                        TitleImage = DX.LoadGraph(AppPath() & "\Image\" & Texture & "\Title.bmp")
                        PlayerName = UserName

                        MsgBox("保存完了", MsgBoxStyle.Information, "保存")
                    Case 6
                        Exit Sub
                End Select
            End If
            DX.WaitTimer(20)

        Loop
    End Sub

    ''' <summary>
    ''' Shows Title, each Cr-separated line of msg and a text box, and returns "get/&lt;text&gt;"
    ''' when input is confirmed. On cancel or Escape it returns "empty/&lt;text&gt;", using "empty"
    ''' as the text when nothing was typed. DxLib's CheckKeyInput gives 1 when input is confirmed
    ''' and 2 when it is cancelled; the input allows up to 30 characters.
    ''' </summary>
    Private Function StrInput(Title As String, msg As String) As String
        Dim inputHandle As Integer = DX.MakeKeyInput(30, 0, 0, 0)
        Dim inputStr As New StringBuilder
        Dim SizeXArr(0) As Integer
        Dim data As String() = msg.Split(ControlChars.Cr)
        SizeXArr(0) = DX.GetDrawStringWidthToHandle(Title, -1, BigFont1)

        DX.SetActiveKeyInput(inputHandle)
        While True
            DX.ClearDrawScreen()
            DX.DrawGraph(0, 0, BackGroundImage, 0)
            DX.DrawStringToHandle((ScreenX - SizeXArr(0)) / 2, 35, Title, DX.GetColor(255, 255, 255), BigFont1)
            DX.DrawKeyInputString(0, 0, inputHandle)
            If DX.CheckKeyInput(inputHandle) = 1 And Len(inputStr.ToString()) <= 0 Then
                MsgBox("文字の長さは1文字以上にしてください。", MsgBoxStyle.Exclamation, "文字数")
                DX.SetActiveKeyInput(inputHandle)
            End If

            Select Case DX.CheckKeyInput(inputHandle)
                Case 1
                    DX.DeleteKeyInput(inputHandle)
                    Return "get/" & inputStr.ToString()
                Case 2
                    DX.DeleteKeyInput(inputHandle)
                    If inputStr.ToString() = "" Then inputStr.Append("empty")
                    Return "empty/" & inputStr.ToString()
            End Select

            ' The typed text is copied into inputStr after the checks above, so the returned text
            ' is the one read on the previous frame.
            DX.GetKeyInputString(inputStr, inputHandle)
            DX.DrawStringToHandle((ScreenX - DX.GetDrawStringWidthToHandle(inputStr.ToString(), -1, BigFont1)) / 2, 313, inputStr.ToString(), DX.GetColor(255, 255, 255), BigFont1)
            DX.DrawBox(150, 313, 694, 313 + 32, DX.GetColor(255, 255, 255), DX.FALSE)
            For i As Integer = 0 To UBound(data)
                ' The message lines start at y 168 and are 32 pixels apart.
                DX.DrawStringToHandle((ScreenX - DX.GetDrawStringWidthToHandle(data(i), -1, BigFont1)) / 2, i * 32 - 32 + 200, data(i), DX.GetColor(255, 255, 255), BigFont1)
            Next

            IfEnd()
            If DX.CheckHitKey(DX.KEY_INPUT_ESCAPE) Then
                DX.DeleteKeyInput(inputHandle)
                If inputStr.ToString() = "" Then inputStr.Append("empty")
                Return "empty/" & inputStr.ToString()
            End If

            DX.WaitTimer(20)
        End While

    End Function

    ''' <summary>
    ''' Counts occurrences by the change in length when they are removed; "a\rb\r" gives 4 - 2 = 2.
    ''' </summary>
    Private Function CountChar(s As String, c As Char) As Integer
        Return (s.Length - s.Replace(c.ToString(), "").Length)
    End Function
    ''' <summary>
    ''' All data files and image folders are resolved from the folder of the running assembly.
    ''' </summary>
    Public Function AppPath() As String
        Return IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
    End Function
    ''' <summary>
    ''' DX.ProcessMessage returns -1 once the window has closed; exits is set first and the 1-second
    ''' sleep gives the reader task time to see it before the process ends.
    ''' </summary>
    Public Sub IfEnd()
        'DxLib終了時処理
        If DX.ProcessMessage() = -1 Then
            exits = True
            Threading.Thread.Sleep(1000)
            DX.DxLib_End()
            End

        End If
    End Sub

End Module
