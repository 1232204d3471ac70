''' <summary>The board's rules and its messages, on Minos built as Main builds them.</summary>
Public Class MinoTests
    Private Shared Function NewMino() As Mino
        ' Main's texture and path are shared by every test, so each Mino is built after setting
        ' the same texture.
        Main.Texture = "Texture2"
        Dim m = New Mino(Main.AppPath())
        ' Multipliers of 1 keep score and attack unscaled in tests that don't set their own.
        m.ScoreMag = 1
        m.AttackMag = 1
        Return m
    End Function

    <Fact>
    Public Sub MovesStopAtTheWallAndAtBlocks()
        Dim m = NewMino()
        m.Sprait = m.NumToArray(Mino.Yellow)
        m.Sy = 5
        For i = 1 To 6
            ' Six moves are more than enough to reach the wall, so the test expects the piece to
            ' stop at Sx 1.
            m.SpraitLeft()
        Next
        Assert.Equal(1, m.Sx)
        m.Board(6, 5) = Mino.Gray
        ' The test expects False for the move that succeeds (Sx 1 to 2) and True for the next one,
        ' which the gray block at row 6, column 5 stops, leaving Sx at 2.
        Assert.False(m.SpraitRight())
        Assert.True(m.SpraitRight())
        Assert.Equal(2, m.Sx)
    End Sub

    <Fact>
    Public Sub RotateTurnsCounterClockwiseAndIsUndoneOnCollision()
        Dim m = NewMino()
        m.Sprait = m.NumToArray(Mino.Orange)
        m.Sy = 5
        Assert.True(m.Rotate())
        ' The copy lets the test check that the blocked turn below leaves the piece exactly as it
        ' was.
        Dim turned As Integer(,) = m.Sprait.Clone()
        For Each cell In {(1, 2), (1, 3), (2, 3), (3, 3)}
            Assert.Equal(Mino.Orange, m.Sprait(cell.Item1, cell.Item2))
        Next
        ' This fills a cell two rows below the piece's origin, which the test expects the next
        ' turn to need.
        m.Board(m.Sy + 2, m.Sx) = Mino.Gray
        Assert.False(m.Rotate())
        Assert.Equal(turned, m.Sprait)
    End Sub

    <Fact>
    Public Sub LandingLocksThePieceAndBringsTheNext()
        Dim m = NewMino()
        m.Sprait = m.NumToArray(Mino.Yellow)
        ' The next piece is copied before landing, because landing is expected to make it the
        ' current one.
        Dim nextPiece = m.NextSprait.Clone()
        m.Sy = 19
        Assert.True(m.SpraitDown())
        ' A square piece dropped from Sy 19 is expected to lock into rows 20 and 21, the last two
        ' rows above the wall row 22.
        Assert.Equal(Mino.Yellow, m.Board(20, 5))
        Assert.Equal(Mino.Yellow, m.Board(21, 6))
        Assert.Equal(nextPiece, m.Sprait)
        Assert.Equal(0, m.Sy)
        Assert.False(m.GameOver)

        m.Sprait = m.NumToArray(Mino.Yellow)
        ' Columns 2 to 11 are the ten playfield columns, so filling row 3 leaves a new piece no
        ' room near the top.
        For c = 2 To 11
            m.Board(3, c) = Mino.Gray
        Next
        m.SpraitDown()
        Assert.True(m.GameOver)
    End Sub

    <Fact>
    Public Sub FullRowsClearScoreAttackAndCancelWaitingGarbage()
        Dim m = NewMino()
        m.ScoreMag = 2
        m.AttackMag = 1.5
        ' One garbage row is waiting, and the clear below is expected to cancel it.
        m.AttackYou = 1
        For c = 2 To 11
            m.Board(21, c) = Mino.Gray
        Next
        m.Board(20, 3) = Mino.Red
        Assert.Equal(1, m.LineClear())
        Assert.Equal(Mino.Red, m.Board(21, 3))
        Assert.Equal(Mino.Empty, m.Board(20, 3))
        Assert.Equal(Mino.Wall, m.Board(22, 6))
        ' With ScoreMag 2, one cleared row is expected to give 2000.
        Assert.Equal(2000.0, m.Score)
        Assert.Equal(2, m.AttackBuffer)
        Assert.NotEqual(-1.0, m.AttackID)
        Assert.Equal(0, m.AttackYou)

        For r = 20 To 21
            For c = 2 To 11
                m.Board(r, c) = Mino.Gray
            Next
        Next
        Assert.Equal(2, m.LineClear())
        ' Two rows at ScoreMag 2 add 4000, so the score reaches 6000 in all.
        Assert.Equal(6000.0, m.Score)
        Assert.Equal(3, m.AttackBuffer)
        Assert.Equal(0, m.AttackYou)
        ' With no full row left, no row is cleared.
        Assert.Equal(0, m.LineClear())
    End Sub

    <Fact>
    Public Sub EachLockedPieceTakesOneGarbageRow()
        Dim m = NewMino()
        m.AttackYou = 2
        m.Board(21, 2) = Mino.Red
        m.Sprait = m.NumToArray(Mino.Yellow)
        m.Sx = 6
        m.Sy = 19
        m.SpraitDown()
        Assert.Equal(1, m.AttackYou)
        ' The waiting garbage row pushes the board up one row, so the red block moves from row 21
        ' to 20 and the square locks with a cell at row 19 instead of 20.
        Assert.Equal(Mino.Red, m.Board(20, 2))
        Assert.Equal(Mino.Yellow, m.Board(19, 7))
        Dim row = Enumerable.Range(2, 10).Select(Function(c) m.Board(21, c)).ToArray()
        ' The new bottom row is expected to be nine gray cells and one hole across the ten
        ' columns.
        Assert.Equal(1, row.Count(Function(v) v = Mino.Empty))
        Assert.Equal(9, row.Count(Function(v) v = Mino.Gray))
    End Sub

    <Fact>
    Public Sub TheOpponentsMessagesMirrorItsBoard()
        Dim mine = NewMino(), theirs = NewMino()
        Main.PlayerName = "Alice"
        theirs.Sx = 5
        theirs.Sy = 7
        theirs.Score = 3000
        theirs.Board(21, 3) = Mino.Red
        theirs.HoldSprait = theirs.NumToArray(Mino.Purple)
        theirs.AttackBuffer = 3
        theirs.AttackID = 42
        theirs.ChatID = 7
        theirs.Chat = "a／b"
        Dim msg = theirs.TCPcharacter()

        ' A message with a prefix and a malformed INFO line are both expected to change nothing.
        mine.TCPcharacterToVar("X" & msg)
        mine.TCPcharacterToVar("INFO/oops")
        Assert.Equal(0, mine.Sx2)
        Assert.Equal(0, mine.AttackYou)
        Assert.Empty(mine.ChatList)

        mine.TCPcharacterToVar(msg)
        ' The same message arrives twice, yet the test expects the attack of 3 and the chat line
        ' once only, since AttackID 42 and ChatID 7 repeat.
        mine.TCPcharacterToVar(msg)
        Assert.Equal(5, mine.Sx2)
        Assert.Equal(7, mine.Sy2)
        Assert.Equal(3000.0, mine.Score2)
        Assert.Equal(Mino.Red, mine.Mino2(21, 3))
        Assert.Equal(theirs.Sprait, mine.Sprait2)
        Assert.Equal(theirs.NextSprait, mine.NextSprait2)
        Assert.Equal(theirs.HoldSprait, mine.HoldSprait2)
        Assert.Equal("Alice", Main.Player2Name)
        Assert.Equal(3, mine.AttackYou)
        ' The full-width slash sent in the chat arrives as a plain slash, after the sender's name.
        Assert.Equal({"<Alice>a/b"}, mine.ChatList)
        Assert.False(Main.GameOverOP)

        theirs.Chat = "STOP"
        mine.TCPcharacterToVar(theirs.TCPcharacter(True))
        Assert.True(Main.GameOverOP)
        Assert.False(mine.ErrorStop)
        ' A bare STOP, which the game server sends when the opponent leaves, sets ErrorStop, while
        ' a chat of STOP in a game message sets GameOverOP.
        mine.TCPcharacterToVar("STOP")
        Assert.True(mine.ErrorStop)
    End Sub

    <Fact>
    Public Sub WithGravityLooseBlocksFallEvery240thDraw()
        Dim m = NewMino()
        m.Gravity = True
        m.Board(10, 5) = Mino.Red
        m.Board(21, 3) = Mino.Green
        For i = 1 To 239
            ' 239 draws leave the loose block in place; the 240th moves it down one row, while the
            ' block resting on the bottom row stays put.
            m.Draw(20, 20, True)
        Next
        Assert.Equal(Mino.Red, m.Board(10, 5))
        m.Draw(20, 20, True)
        Assert.Equal(Mino.Empty, m.Board(10, 5))
        Assert.Equal(Mino.Red, m.Board(11, 5))
        Assert.Equal(Mino.Green, m.Board(21, 3))
    End Sub
End Class
