' Holds one player's falling-block game state and a mirrored copy of a networked opponent's, and
' draws either side with DxLib. Pieces live in 4x4 grids, and their cell values are also indexes
' into the loaded tile images, so board, piece and network data share the range 0..9. The move
' methods shift the piece by Sx or Sy and undo the shift when TouchSprait reports an overlap.
' SpraitDown locks a landed piece into Board, may raise one garbage row, and spawns the next
' piece; LineClear collapses full rows and sets the outgoing attack. TCPcharacter writes the local
' state as one INFO line split by "/", and TCPcharacterToVar reads the same layout into the
' opponent fields, so the two must keep the same field order.
Imports DxLibDLL.DX

Public Class Mino

    ''' <summary>
    ''' Cell codes 0 to 7 are empty and the seven piece colours. Each value is also the index of its
    ''' tile in Image, and NumToArray fills a piece with its own code.
    ''' </summary>
    Public Const Empty As Integer = 0
    Public Const Cyan As Integer = 1
    Public Const Yellow As Integer = 2
    Public Const Green As Integer = 3
    Public Const Red As Integer = 4
    Public Const Blue As Integer = 5
    Public Const Orange As Integer = 6
    Public Const Purple As Integer = 7

    ''' <summary>
    ''' Wall fills the two side columns and the bottom row, so the collision and full-row checks
    ''' treat the border as occupied.
    ''' </summary>
    Public Const Wall As Integer = 8

    ''' <summary>
    ''' Gray is written only for garbage rows raised in SpraitDown.
    ''' </summary>
    Public Const Gray As Integer = 9

    ''' <summary>
    ''' Board column of the piece grid's left edge; piece cell (c, l) lands on column Sx + l - 1.
    ''' </summary>
    Public Sx As Integer

    ''' <summary>
    ''' Board row of the piece grid's top edge. It is 0 at spawn, so the grid's first row sits above
    ''' the board.
    ''' </summary>
    Public Sy As Integer


    ''' <summary>
    ''' Opponent piece position as parsed by TCPcharacterToVar; only values whose magnitude fits the
    ''' board bounds are accepted.
    ''' </summary>
    Public Sx2 As Integer

    Public Sy2 As Integer

    ''' <summary>
    ''' Tile handles indexed by cell code 0..9, loaded from files named 0.bmp to 9.bmp.
    ''' </summary>
    Public Image(9) As Integer

    ''' <summary>
    ''' Current piece as a 4x4 grid using indexes 1..4; index 0 of each dimension is never read.
    ''' Sprait2 holds the opponent's current piece.
    ''' </summary>
    Public Sprait(4, 4) As Integer
    Public Sprait2(4, 4) As Integer

    ''' <summary>
    ''' Kind (1..7) of the piece now in NextSprait, not the falling one, because NewSprait draws the
    ''' kind for the next slot.
    ''' </summary>
    Public SpraitMino As Integer

    ''' <summary>
    ''' Rows 1..22 by columns 1..12; the play area is rows 1..21 and columns 2..11. Row 0 lies
    ''' outside play, and LineClear copies it into row 1.
    ''' </summary>
    Public Board(22, 12) As Integer

    ''' <summary>
    ''' Opponent's board as last received, in the same layout as Board; it is drawn when Draw gets
    ''' you = False.
    ''' </summary>
    Public Mino2(22, 12) As Integer

    ''' <summary>
    ''' Running score. LineClear adds to it, and Draw lights the three icons at 2000, 7000 and
    ''' 10000.
    ''' </summary>
    Public Score As Double
    Public Score2 As Double
    ''' <summary>
    ''' 攻撃残
    ''' </summary>
    Public Attack As Integer
    ''' <summary>
    ''' 自分に来てる攻撃
    ''' </summary>
    Public AttackYou As Integer
    ''' <summary>
    ''' ブロック生成フラグ(攻撃が当たった時)
    ''' </summary>
    Public AttackBuffer As Integer

    Public ScoreFont As Integer

    Public Const Test As Boolean = False
    Public Const Test2 As Boolean = False

    Public Const Test3 As Boolean = False

    ''' <summary>
    ''' Index 0 is the lit icon and index 1 the Off image; Draw picks one by score threshold.
    ''' </summary>
    Private AttackIcon(1) As Integer

    Private ProtectIcon(1) As Integer
    Private ClearIcon(1) As Integer

    ''' <summary>
    ''' When set, Draw drops loose blocks one row on every 240th call, counted in GravityWork.
    ''' </summary>
    Public Gravity As Boolean
    Public GravityWork As Integer

    Public GameOver As Boolean

    Public ErrorStop As Boolean
    ''' <summary>
    ''' 攻撃してきたID
    ''' </summary>
    Public AttackID As Double
    ''' <summary>
    ''' Get時の攻撃ID
    ''' </summary>
    Public GetID As Double

    Public NextSprait(4, 4) As Integer
    Public HoldSprait(4, 4) As Integer

    Public NextSprait2(4, 4) As Integer
    Public HoldSprait2(4, 4) As Integer


    Public Holds As Boolean

    ''' <summary>
    ''' ScoreMag scales the points LineClear adds, and AttackMag scales the rows it sends.
    ''' </summary>
    Public ScoreMag As Double
    Public AttackMag As Double
    Public FallMag As Double

    ''' <summary>
    ''' Receives the finished text from the key-input handle. Chat keeps the sendable copy, with its
    ''' slashes swapped for full-width ones.
    ''' </summary>
    Public ChatStr As Text.StringBuilder = New Text.StringBuilder

    Public ChatID As Double

    Public GetChatID As Double
    Public ChatHandle As Integer
    ''' <summary>
    ''' チャット入力中かどうか
    ''' </summary>
    Public ChatBoolean As Boolean
    ''' <summary>
    ''' 相手からくるチャットメッセージ
    ''' </summary>
    Public Chat As String
    ''' <summary>
    ''' Chat lines shown on screen, oldest first; Draw trims the list back to ten.
    ''' </summary>
    Public ChatList As List(Of String)
    ''' <summary>
    ''' Builds an empty walled board, loads tiles and icons from
    ''' directory\Image\&lt;Main.Texture&gt;, and primes the piece queue. The first NewSprait only
    ''' fills NextSprait, because Sprait gets a copy of the still-empty next grid. The second moves
    ''' that piece into Sprait and draws a fresh next piece.
    ''' </summary>
    Sub New(ByVal directory As String)
        Dim c, l As Integer
        For c = 1 To 22 Step 1
            For l = 1 To 12 Step 1
                Board(c, l) = Empty
            Next
        Next

        For c = 1 To 22 Step 1
            Board(c, 1) = Wall
            Board(c, 12) = Wall
        Next

        For l = 1 To 12 Step 1
            Board(22, l) = Wall
        Next

        For c = 0 To 9 Step 1
            Image(c) = LoadGraph(directory & "\Image\" & Main.Texture & "\" & c & ".bmp")
        Next


        ' An idle opponent also sends -1, so its initial AttackID matches GetID and adds no rows.
        AttackID = -1

        GetID = -1

        ScoreFont = CreateFontToHandle("メイリオ", 20, 5)

        AttackIcon(0) = LoadGraph(directory & "\Image\" & Main.Texture & "\Attack.bmp")
        AttackIcon(1) = LoadGraph(directory & "\Image\" & Main.Texture & "\OffAttack.bmp")

        ClearIcon(0) = LoadGraph(directory & "\Image\" & Main.Texture & "\Clear.bmp")
        ClearIcon(1) = LoadGraph(directory & "\Image\" & Main.Texture & "\OffClear.bmp")

        ProtectIcon(0) = LoadGraph(directory & "\Image\" & Main.Texture & "\Protect.bmp")
        ProtectIcon(1) = LoadGraph(directory & "\Image\" & Main.Texture & "\OffProtect.bmp")

        Me.NewSprait(True)

        Me.NewSprait(True)


        Me.ErrorStop = False

        Me.Holds = False

        With Me

            ' Key-input handle for chat text of up to 50 characters; Draw polls it while
            ' ChatBoolean is set.
            ChatHandle = MakeKeyInput(50, False, False, False)

            ' -1 means no chat has been sent; TCPcharacterToVar ignores a received ChatID of -1.
            ChatID = -1

            GetChatID = -1

            ChatList = New List(Of String)

        End With

    End Sub
    ''' <summary>
    ''' 消すラインの数を返す
    ''' </summary>
    Public Function LineClear() As Integer
        Dim Lines As Boolean
        Dim Score As Double = 0
        Dim Ret As Integer = 0
        Dim con = True
        ' Rescans from the top until a full pass finds no full row. A row counts as full when all
        ' 12 of its cells, walls included, are non-empty.
        While (con)
            con = False
            For c = 1 To 21 Step 1
                Lines = True
                For l = 1 To 12 Step 1
                    If Me.Board(c, l) = Empty Then
                        Lines = False
                    End If
                Next
                If Lines Then
                    ' Rows 1..c shift down one, each taking the snapshot's row above, and row 1
                    ' takes row 0. The walls in columns 1 and 12 are left alone.
                    Dim bu As Integer(,) = CType(Me.Board.Clone, Integer(,))
                    For I = 1 To c Step 1
                        For II = 2 To 11 Step 1
                            Me.Board(I, II) = bu(I - 1, II)
                        Next
                    Next
                    ' Points double with each cleared line: 1 line gives 1000, 2 give 2000, 3 give
                    ' 4000 and 4 give 8000, before ScoreMag.
                    Score *= 2
                    If Score = 0 Then
                        Score = 1000
                    End If

                    Ret += 1
                    ' Each cleared line cancels one pending incoming garbage row, never going
                    ' below zero.
                    Me.AttackYou -= 1
                    If Me.AttackYou < 0 Then
                        Me.AttackYou = 0
                    End If
                    con = True
                End If
            Next
        End While
        If Ret <> 0 Then
            ' The outgoing row count is rounded to Integer, e.g. 2 lines with AttackMag 1.5 send
            ' 3. AttackID takes Timer so the receiver can tell a new attack from a repeated one.
            ' When nothing clears, both stay unchanged and the unchanged ID stops the receiver
            ' from counting them again.
            Me.AttackBuffer = Ret * Me.AttackMag
            Me.AttackID = Timer
            Debug.Print(Me.AttackBuffer & ":" & Me.AttackID)
        End If
        Me.Score += Score * Me.ScoreMag
        Return Ret
    End Function
    ''' <summary>
    ''' True when any filled piece cell overlaps a non-empty board cell, walls included. Piece cells
    ''' outside rows 1..22 or columns 1..12 are skipped, so a piece poking above the top never
    ''' collides there.
    ''' </summary>
    Public Function TouchSprait() As Boolean
        For c = 1 To 4 Step 1
            For l = 1 To 4 Step 1
                If Me.Sy + c - 1 >= 1 And Me.Sy + c - 1 <= 22 And Me.Sx + l - 1 >= 1 And Me.Sx + l - 1 <= 12 Then
                    If Me.Sprait(c, l) <> Empty And Me.Board(Me.Sy + c - 1, Me.Sx + l - 1) <> Empty Then
                        Return True
                    End If
                End If
            Next
        Next
        Return False
    End Function
    ''' <summary>
    ''' Makes NextSprait the falling piece and draws a new random kind 1..7 for the next slot. move
    ''' = True resets the position to row 0, column 4, the spawn point that SpraitDown's game-over
    ''' test checks.
    ''' </summary>
    Public Sub NewSprait(Optional ByVal move As Boolean = True)
        If move Then
            Me.Sy = 0
            Me.Sx = 4
        End If
        With Me
            .SpraitMino = Int(Rnd() * 7) + 1
            .Sprait = CType(.NextSprait.Clone, Integer(,))
            .NextSprait = Me.NumToArray(.SpraitMino)
        End With
    End Sub
    ''' <summary>
    ''' Returns a fresh 4x4 grid for kind num, filled with num itself in rows 2..3 (row 2 only for
    ''' kind 1). Kind 1 is a line, 2 a square, 3 and 4 the two skew shapes, 5 and 6 the two hooked
    ''' shapes, and 7 the T. Any other num gives an all-empty grid.
    ''' </summary>
    Public Function NumToArray(ByVal num As Integer) As Integer(,)
        Dim Ret(4, 4) As Integer
        For c = 1 To 4 Step 1
            For l = 1 To 4 Step 1
                Ret(c, l) = Empty
            Next
        Next
        Select Case num

            Case 1
                Ret(2, 1) = num
                Ret(2, 2) = num
                Ret(2, 3) = num
                Ret(2, 4) = num

            Case 2
                Ret(2, 2) = num
                Ret(2, 3) = num
                Ret(3, 2) = num
                Ret(3, 3) = num

            Case 3
                Ret(2, 2) = num
                Ret(2, 3) = num
                Ret(3, 1) = num
                Ret(3, 2) = num

            Case 4
                Ret(2, 2) = num
                Ret(2, 3) = num
                Ret(3, 3) = num
                Ret(3, 4) = num

            Case 5
                Ret(2, 1) = num
                Ret(3, 1) = num
                Ret(3, 2) = num
                Ret(3, 3) = num
            Case 6
                Ret(2, 4) = num
                Ret(3, 2) = num
                Ret(3, 3) = num
                Ret(3, 4) = num
            Case 7
                Ret(2, 2) = num
                Ret(3, 1) = num
                Ret(3, 2) = num
                Ret(3, 3) = num
        End Select
        Return Ret
    End Function
    ''' <summary>
    ''' Moves the piece down one row and returns True if it landed. On landing it steps back, writes
    ''' the piece's filled cells into Board and spawns the next piece. A landing still at spawn (row
    ''' 0, column 4) sets GameOver, and clearing rows is left to LineClear.
    ''' </summary>
    Public Function SpraitDown()
        Dim Bo As Boolean
        With Me
            .Sy += 1
            Bo = .TouchSprait
            If .TouchSprait Then
                .Sy -= 1
                If .Sy = 0 And .Sx = 4 Then
                    .GameOver = True
                End If
                For c = 1 To 4 Step 1
                    For l = 1 To 4 Step 1
                        If .Sprait(c, l) <> Empty Then
                            .Board(.Sy + c - 1, .Sx + l - 1) = .Sprait(c, l)
                        End If
                    Next
                Next
                ' One pending garbage row per landing: rows 2..22 move up one and row 1's content
                ' is lost. Row 21 has just received the bottom wall row, so it is refilled with
                ' Gray, leaving one random hole in columns 2..11.
                If .AttackYou > 0 Then
                    .AttackYou -= 1
                    Dim bu As Integer(,) = CType(Me.Board.Clone, Integer(,))
                    For I = 1 To 21 Step 1
                        For II = 2 To 11 Step 1
                            Me.Board(I, II) = bu(I + 1, II)
                        Next
                    Next
                    For II = 2 To 11 Step 1
                        Me.Board(21, II) = Gray
                    Next
                    Me.Board(21, Int(Rnd() * 10) + 2) = Empty
                End If
                .NewSprait()
            End If
        End With
        Return Bo
    End Function
    ''' <summary>
    ''' Returns True when the move was blocked, in which case Sx is restored; SpraitLeft works the
    ''' same way.
    ''' </summary>
    Public Function SpraitRight()
        With Me
            .Sx += 1
            Dim Bo As Boolean
            Bo = .TouchSprait
            If .TouchSprait Then
                .Sx -= 1
            End If
            Return Bo
        End With
    End Function
    Public Function SpraitLeft()
        With Me
            .Sx -= 1
            Dim Bo As Boolean
            Bo = .TouchSprait
            If .TouchSprait Then
                .Sx += 1
            End If
            Return Bo
        End With
    End Function

    ''' <summary>
    ''' 送るためのメッセージを作るサブ
    ''' </summary>
    Public Function TCPcharacter(Optional ByVal GameOverTrue As Boolean = False) As String
        ' Field indexes after splitting on "/": 0 INFO, 1 Sx, 2 Sy, 3 Score, 4 AttackBuffer, 5
        ' GameOver, 6 AttackYou, 7 AttackID, 8..23 piece, 24..287 board (22x12, row by row),
        ' 288..303 next, 304..319 hold, 320 player name, 321 ChatID and 322 chat text.
        ' TCPcharacterToVar reads these exact indexes.
        Dim Ret As String
        With Me
            Ret = "INFO" & "/" & .Sx & "/" & .Sy & "/"
            Ret &= .Score & "/"

            Ret &= .AttackBuffer & "/"

            ' GameOverTrue puts True in the game-over field regardless of GameOver.
            Ret &= IIf(GameOverTrue, True, GameOver) & "/"

            '自分に来ている攻撃数
            Ret &= .AttackYou & "/"
            'ブロック生成ID
            Ret &= .AttackID & "/"

            For c = 1 To 4 Step 1
                For l = 1 To 4 Step 1
                    Ret &= .Sprait(c, l) & "/"
                Next
            Next

            For c = 1 To 22 Step 1
                For l = 1 To 12 Step 1
                    Ret &= .Board(c, l) & "/"
                Next
            Next

            For c = 1 To 4 Step 1
                For l = 1 To 4 Step 1
                    Ret &= .NextSprait(c, l) & "/"
                Next
            Next

            For c = 1 To 4 Step 1
                For l = 1 To 4 Step 1
                    Ret &= .HoldSprait(c, l) & "/"
                Next
            Next

            Ret &= Main.PlayerName & "/"
            ' Chat comes last with no trailing slash. Draw has already swapped its slashes for
            ' full-width ones, which keeps the field count fixed.
            Ret &= .ChatID & "/" & .Chat
        End With
        Return Ret
    End Function
    ''' <summary>
    ''' Parses messages built by TCPcharacter into the opponent fields, handling each LF-separated
    ''' line in turn. Any conversion or index failure is caught and logged. That ends processing of
    ''' the rest of the message, but values already assigned are kept.
    ''' </summary>
    Public Sub TCPcharacterToVar(ByVal msg As String)
        Try
            If msg = "" Then
                Exit Sub
            End If
            ' Messages starting with X are ignored entirely.
            If Left(msg, 1) = "X" Then
                Exit Sub
            End If
            ' A line starting with STOP stops play, checked before splitting into lines; STOP
            ' inside an INFO line's name or chat does not.
            If (vbLf & msg).IndexOf(vbLf & "STOP") <> -1 Then

                ErrorStop = True

                Exit Sub
            End If
            Dim msg2 As String() = msg.Split(vbLf)
            For i As Integer = 0 To UBound(msg2)
                Dim Str As String() = msg2(i).Split("/")

                If Str(0) = "INFO" Then

                    ' Positions are accepted only within the board's index bounds by magnitude:
                    ' |Sx| <= 12 and |Sy| <= 22.
                    If Math.Abs(CDbl(Str(1))) <= UBound(Me.Board, 2) Then
                        Sx2 = Str(1)
                    End If

                    If Math.Abs(CDbl(Str(2))) <= UBound(Me.Board, 1) Then
                        Sy2 = Str(2)
                    End If

                    Score2 = Str(3)
                    ' Incoming rows are added only when the sender's AttackID differs from the
                    ' last one seen, so the same attack repeated in later INFO lines counts once.
                    ' A negative count is ignored.
                    If Str(7) <> GetID Then
                        GetID = Str(7)
                        If Str(4) >= 0 Then
                            AttackYou += Str(4)
                        End If
                        Debug.Print("get:" & AttackYou & ":" & GetID)
                    End If

                    ' The sender's GameOver flag feeds Main.GameOverOP. The sender's own pending
                    ' count becomes Attack, the meter drawn beside the opponent's board.
                    Main.GameOverOP = CBool(Str(5))
                    Me.Attack = Str(6)

                    For c = 1 To 4 Step 1
                        For l = 1 To 4 Step 1
                            ' Cell values outside 0..9 are skipped, keeping the previous value, so
                            ' Draw never indexes Image out of range.
                            If IsCellValue(Str(8 + ((c - 1) * 4) + (l - 1))) Then
                                Me.Sprait2(c, l) = Str(8 + ((c - 1) * 4) + (l - 1))
                            End If
                        Next
                    Next

                    For c = 1 To 22 Step 1
                        For l = 1 To 12 Step 1
                            If IsCellValue(Str(24 + ((c - 1) * 12) + (l - 1))) Then
                                Me.Mino2(c, l) = Str(24 + ((c - 1) * 12) + (l - 1))
                            End If
                        Next
                    Next

                    For c = 1 To 4 Step 1
                        For l = 1 To 4 Step 1
                            If IsCellValue(Str(288 + ((c - 1) * 4) + (l - 1))) Then
                                Me.NextSprait2(c, l) = Str(288 + ((c - 1) * 4) + (l - 1))
                            End If
                            If IsCellValue(Str(304 + ((c - 1) * 4) + (l - 1))) Then
                                Me.HoldSprait2(c, l) = Str(304 + ((c - 1) * 4) + (l - 1))
                            End If
                        Next
                    Next
                End If

                Main.Player2Name = Str(320)

                Console.WriteLine(UBound(Str))
                Console.WriteLine(Str(321) & "/" & Str(322))

                ' A chat line is added once per new sender ChatID, and -1 means the sender has not
                ' chatted. Full-width slashes are turned back into "/" for display.
                If Str(321) <> -1 And Str(321) <> Me.GetChatID Then

                    Me.GetChatID = Str(321)

                    Me.ChatList.Add("<" & Main.Player2Name & ">" & Str(322).Replace("／", "/"))

                End If

            Next
        Catch ex As Exception

            Console.WriteLine(ex.Message)

        End Try
    End Sub
    ''' <summary>
    ''' True for 0..9, the valid Image indexes. Non-numeric text throws from CInt, which the
    ''' caller's Try catches.
    ''' </summary>
    Private Function IsCellValue(ByVal value As String) As Boolean
        Dim n As Integer = CInt(value)
        Return n >= 0 And n <= UBound(Me.Image)
    End Function
    ''' <summary>
    ''' Turns the piece a quarter turn counterclockwise inside its 4x4 grid: old cell (r, k) moves
    ''' to (5 - k, r). For example, the line in row 2 becomes a vertical line in column 2. On
    ''' overlap the old grid is restored and False is returned, the opposite sense from the move
    ''' methods.
    ''' </summary>
    Public Function Rotate() As Boolean
        Dim sp As Integer(,) = CType(Me.Sprait.Clone, Integer(,))
        For c = 1 To 4 Step 1
            For l = 1 To 4 Step 1
                Me.Sprait(c, l) = sp(l, 5 - c)
            Next
        Next
        If Me.TouchSprait Then
            Me.Sprait = sp
            Return False
        Else
            Return True
        End If

    End Function
    ''' <summary>
    ''' Draws one side. you = True shows Board, Sprait, NextSprait, HoldSprait and the local score;
    ''' False shows the opponent copies 40 pixels further right. Every call also polls chat input,
    ''' trims and draws the chat list, and advances the gravity counter, whichever side is drawn.
    ''' </summary>
    Public Sub Draw(ByVal width As Integer, ByVal height As Integer, ByVal you As Boolean)
        With Me

            If Me.ChatBoolean Then

                ' A non-zero result means input has ended. Text that is blank after removing ASCII
                ' and full-width spaces is dropped.
                If CheckKeyInput(Me.ChatHandle) <> 0 Then

                    Me.ChatBoolean = False

                    GetKeyInputString(Me.ChatStr, Me.ChatHandle)

                    If Me.ChatStr.ToString.Replace(" ", "").Replace("　", "") <> "" Then

                        ' A fresh ChatID from Timer lets the receiver add this message exactly
                        ' once.
                        Me.ChatID = Timer

                        Me.Chat = Me.ChatStr.ToString.Replace("/", "／")

                        Me.ChatList.Add("<" & Main.PlayerName & ">" & Me.Chat.Replace("／", "/"))

                    End If

                End If

                DrawKeyInputString(0, 0, Me.ChatHandle)

            End If

            ' Removes at most one line per call, so the list settles at ten entries.
            If Not Me.ChatList.Count - 1 < 10 Then
                Me.ChatList.RemoveAt(0)
            End If

            SetDrawBlendMode(DX_BLENDMODE_ALPHA, 180)

            For a As Integer = Me.ChatList.Count - 1 To 0 Step -1
                ' The newest line sits just above the screen's bottom edge; older lines stack upward
                ' one font height each.
                DrawString(0, Main.ScreenY - ((Me.ChatList.Count - a) * GetFontSize), Me.ChatList.Item(a), GetColor(255, 255, 255))
            Next

            SetDrawBlendMode(DX_BLENDMODE_NOBLEND, 0)


            .GravityWork += 1


            ' On every 240th call with Gravity on, each non-empty cell above an empty one moves
            ' down one row. Tests read the snapshot b, so a block falls at most one row per tick
            ' and is not moved twice in one pass. Walls never move, because the cell under a wall
            ' is also wall.
            If .GravityWork >= 240 Then

                .GravityWork = 0

                If .Gravity Then

                    Dim b(22, 12) As Integer

                    For gy = 1 To 22 Step 1

                        For ll = 1 To 12 Step 1

                            b(gy, ll) = .Board(gy, ll)

                        Next

                    Next

                    For gy = 1 To 21 Step 1

                        For ll = 1 To 12 Step 1

                            If b(gy, ll) <> Empty Then

                                If b(gy + 1, ll) = Empty Then

                                    .Board(gy + 1, ll) = .Board(gy, ll)

                                    .Board(gy, ll) = Empty

                                End If

                            End If

                        Next

                    Next

                End If
            End If

            Dim str As String = Main.PlayerName & ":" & .Score
            Dim l As Integer = GetDrawStringWidthToHandle(str, -1, .ScoreFont)
            Dim str2 As String = Main.Player2Name & ":" & .Score2
            Dim l2 As Integer = GetDrawStringWidthToHandle(str2, -1, .ScoreFont)

            If you Then

                ' Name and score are centred over the 288-pixel board width (12 cells of 24
                ' pixels).
                DrawStringToHandle(width + (12 * 24 - l) / 2, height, str, GetColor(255, 255, 255), .ScoreFont)

            Else

                DrawStringToHandle(width + 44 + (12 * 24 - l2) / 2, height, str2, GetColor(255, 255, 255), .ScoreFont)

            End If

            For c = 1 To 22 Step 1

                For l = 1 To 12 Step 1

                    If you Then

                        ' Cell (c, l) spans x from width + (l-1)*24 and y from height + 40 +
                        ' (c-1)*24, 24 pixels each way. For example, row 1, column 1 covers
                        ' (width, height+40) to (width+24, height+64).
                        DrawExtendGraph(width + l * 24 - 24, height + c * 24 - 24 + 40, width + l * 24, height + c * 24 + 40, .Image(.Board(c, l)), 0)

                    Else

                        DrawExtendGraph(width + l * 24 - 24 + 40, height + c * 24 - 24 + 40, width + l * 24 + 40, height + c * 24 + 40, .Image(.Mino2(c, l)), 0)

                    End If

                Next

            Next


            For c = 1 To 4 Step 1

                For l = 1 To 4 Step 1

                    If you Then

                        If .Sprait(c, l) <> Empty Then

                            ' Piece cells use the same formula offset by the piece position, so at
                            ' Sy = 0 the grid's first row draws at height + 16, above the board.
                            DrawExtendGraph(width + (l + .Sx - 1) * 24 - 24, height + (c + .Sy - 1) * 24 - 24 + 40, width + (l + .Sx - 1) * 24, height + (c + .Sy - 1) * 24 + 40, .Image(.Sprait(c, l)), 0)

                        End If

                    Else

                        If .Sprait2(c, l) <> Empty Then

                            DrawExtendGraph(width + (l + .Sx2 - 1) * 24 - 24 + 40, height + (c + .Sy2 - 1) * 24 - 24 + 40, width + (l + .Sx2 - 1) * 24 + 40, height + (c + .Sy2 - 1) * 24 + 40, .Image(.Sprait2(c, l)), 0)

                        End If

                    End If

                Next

            Next

            ' These clamps change the counts themselves, not just the display, so more than eight
            ' pending rows are kept as eight.
            If .AttackYou > 8 Then .AttackYou = 8

            If .Attack > 8 Then .Attack = 8

            If you Then

                For c = 1 To .AttackYou

                    ' Meter squares stack upward one column right of the board, starting level
                    ' with the bottom wall row: c = 1 spans height+544 to height+568.
                    DrawExtendGraph(width + 24 * 12 + 24, height + (22 * 24) - c * 24 + 40, width + 24 * 12 + 24 + 24, height + (22 * 24) - c * 24 + 40 + 24, .Image(Red), 0)

                Next

            Else

                For c = 1 To .Attack

                    DrawExtendGraph(width + 24 * 12 + 24 + 40, height + (22 * 24) - c * 24 + 40, width + 24 * 12 + 24 + 40 + 24, height + (22 * 24) - c * 24 + 40 + 24, .Image(Red), 0)

                Next

            End If

            Dim Ws As Integer

            If you Then

                ' The Next and Hold panels start about 11 pixels right of the board's edge. The
                ' Next box is at height + 40 and the Hold box at height + 180, each 96 pixels
                ' square.
                Ws = CInt(width + (24 * 12) + 11.5)

            Else

                Ws = CInt(width + (24 * 12) + 11.5 + 40)

            End If

            DrawString(Ws, height + 20, "Next", GetColor(255, 255, 255))

            For c = 1 To 4 Step 1

                For l = 1 To 4 Step 1

                    If you Then

                        If .NextSprait(c, l) <> Empty Then

                            DrawExtendGraph(Ws + l * 24 - 24, height + 40 + c * 24 - 24, Ws + l * 24, height + 40 + c * 24, .Image(.NextSprait(c, l)), 0)

                        End If

                    Else

                        If .NextSprait2(c, l) <> Empty Then

                            DrawExtendGraph(Ws + l * 24 - 24, height + 40 + c * 24 - 24, Ws + l * 24, height + 40 + c * 24, .Image(.NextSprait2(c, l)), 0)

                        End If

                    End If

                Next

            Next
            DrawBox(Ws, height + 40, Ws + 4 * 24, height + 40 + 4 * 24, GetColor(255, 255, 255), 0)

            DrawString(Ws, height + 160, "Hold", GetColor(255, 255, 255))

            For c = 1 To 4 Step 1

                For l = 1 To 4 Step 1

                    If you Then

                        If .HoldSprait(c, l) <> Empty Then

                            DrawExtendGraph(Ws + l * 24 - 24, height + 180 + c * 24 - 24, Ws + l * 24, height + 180 + c * 24, .Image(.HoldSprait(c, l)), 0)

                        End If

                    Else

                        If .HoldSprait2(c, l) <> Empty Then

                            DrawExtendGraph(Ws + l * 24 - 24, height + 180 + c * 24 - 24, Ws + l * 24, height + 180 + c * 24, .Image(.HoldSprait2(c, l)), 0)

                        End If

                    End If

                Next

            Next
            DrawBox(Ws, height + 180, Ws + 4 * 24, height + 180 + 4 * 24, GetColor(255, 255, 255), 0)

            If you Then

                ' Icons below the board light at score 10000 (attack), 7000 (clear) and 2000
                ' (protect), spaced 95 pixels apart.
                If .Score >= 1000 * 10 Then
                    DrawExtendGraph(width + 10, height + 22 * 24 + 20 + 24, width + 10 + 60, (height + 22 * 24 + 20) + 24 + 60, .AttackIcon(0), 0)
                Else
                    DrawExtendGraph(width + 10, height + 22 * 24 + 20 + 24, width + 10 + 60, (height + 22 * 24 + 20) + 24 + 60, .AttackIcon(1), 0)
                End If

                If .Score >= 1000 * 7 Then
                    DrawExtendGraph(width + 95 + 10, (height + 22 * 24 + 20) + 24, width + 95 + 10 + 60, (height + 22 * 24 + 20) + 24 + 60, .ClearIcon(0), 0)
                Else
                    DrawExtendGraph(width + 95 + 10, (height + 22 * 24 + 20) + 24, width + 95 + 10 + 60, (height + 22 * 24 + 20) + 24 + 60, .ClearIcon(1), 0)
                End If

                If .Score >= 1000 * 2 Then
                    DrawExtendGraph(width + 190 + 10, (height + 22 * 24 + 20) + 24, width + 190 + 10 + 60, (height + 22 * 24 + 20) + 24 + 60, .ProtectIcon(0), 0)
                Else
                    DrawExtendGraph(width + 190 + 10, (height + 22 * 24 + 20) + 24, width + 190 + 10 + 60, (height + 22 * 24 + 20) + 24 + 60, .ProtectIcon(1), 0)
                End If

            Else

                If .Score2 >= 1000 * 10 Then
                    DrawExtendGraph(width + 60, height + 22 * 24 + 20 + 24, width + 60 + 60, height + 22 * 24 + 20 + 24 + 60, .AttackIcon(0), 0)
                Else
                    DrawExtendGraph(width + 60, height + 22 * 24 + 20 + 24, width + 60 + 60, height + 22 * 24 + 20 + 24 + 60, .AttackIcon(1), 0)
                End If

                If .Score2 >= 1000 * 7 Then
                    DrawExtendGraph(width + 95 + 60, height + 22 * 24 + 20 + 24, width + 95 + 60 + 60, height + 22 * 24 + 20 + 24 + 60, .ClearIcon(0), 0)
                Else
                    DrawExtendGraph(width + 95 + 60, height + 22 * 24 + 20 + 24, width + 95 + 60 + 60, height + 22 * 24 + 20 + 24 + 60, .ClearIcon(1), 0)
                End If

                If .Score2 >= 1000 * 2 Then
                    DrawExtendGraph(width + 190 + 60, height + 22 * 24 + 20 + 24, width + 190 + 60 + 60, height + 22 * 24 + 20 + 24 + 60, .ProtectIcon(0), 0)
                Else
                    DrawExtendGraph(width + 190 + 60, height + 22 * 24 + 20 + 24, width + 190 + 60 + 60, height + 22 * 24 + 20 + 24 + 60, .ProtectIcon(1), 0)
                End If

            End If

        End With

    End Sub

End Class
