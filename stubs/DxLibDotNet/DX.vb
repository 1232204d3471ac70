' A stand-in for DxLib's .NET wrapper (DxLibDLL.DX), not DxLib: DxLib is a Windows-only native
' game library that cannot run here. It has only the members OnlineTetris calls, and does their
' work with Windows Forms and System.Drawing: everything is drawn into an off-screen picture that
' one window shows, and the window's keys, mouse and typed characters are read back.
Imports System.Drawing
Imports System.IO
Imports System.Text
Imports System.Windows.Forms

Namespace DxLibDLL
    ''' <summary>
    ''' Drawing calls paint into the shared Screen bitmap, and ProcessMessage and WaitTimer repaint
    ''' the window and pump its events, which update Held, Mouse, Pressed and the active KeyInput
    ''' that the reading calls report.
    ''' </summary>
    Public Class DX
        Public Const [FALSE] As Integer = 0
        Public Const DX_FONTTYPE_ANTIALIASING_8X8 As Integer = 1
        Public Const DX_BLENDMODE_NOBLEND As Integer = 0
        Public Const DX_BLENDMODE_ALPHA As Integer = 1
        Public Const KEY_INPUT_RETURN As Integer = Keys.Return, KEY_INPUT_ESCAPE As Integer = Keys.Escape
        Public Const KEY_INPUT_UP As Integer = Keys.Up, KEY_INPUT_DOWN As Integer = Keys.Down
        Public Const KEY_INPUT_LEFT As Integer = Keys.Left, KEY_INPUT_RIGHT As Integer = Keys.Right
        Public Const KEY_INPUT_F5 As Integer = Keys.F5, KEY_INPUT_BACKSLASH As Integer = Keys.Oem5
        Public Const KEY_INPUT_A As Integer = Keys.A, KEY_INPUT_D As Integer = Keys.D, KEY_INPUT_W As Integer = Keys.W
        Public Const KEY_INPUT_S As Integer = Keys.S, KEY_INPUT_Q As Integer = Keys.Q, KEY_INPUT_T As Integer = Keys.T
        Public Const KEY_INPUT_1 As Integer = Keys.D1, KEY_INPUT_2 As Integer = Keys.D2, KEY_INPUT_3 As Integer = Keys.D3

        Private Shared Screen As New Bitmap(640, 480)
        Private Shared Canvas As Graphics = Graphics.FromImage(Screen)
        Private Shared ReadOnly Format As StringFormat = StringFormat.GenericTypographic
        Private Shared ReadOnly DefaultFont As New Font(FontFamily.GenericSansSerif, 16, GraphicsUnit.Pixel)
        Private Shared ReadOnly Graphs As New List(Of Image)
        Private Shared ReadOnly Fonts As New List(Of Font)
        Private Shared ReadOnly Inputs As New Dictionary(Of Integer, KeyInput)
        Private Shared ReadOnly Held As New HashSet(Of Keys)
        Private Shared Title As String = ""
        Private Shared Win As Window
        Private Shared WindowClosed, Pressed As Boolean
        Private Shared Mouse As Point
        Private Shared Alpha As Integer = 255
        Private Shared Active As KeyInput
        Private Shared InputCount As Integer

        ''' <summary>
        ''' bits is ignored here, whereas DxLib uses it as the colour depth.
        ''' </summary>
        Public Shared Sub SetGraphMode(width As Integer, height As Integer, bits As Integer)
            Screen = New Bitmap(width, height)
            Canvas = Graphics.FromImage(Screen)
        End Sub

        ''' <summary>
        ''' This stub leaves the body empty, so the game always runs in a window, whereas DxLib uses
        ''' windowed to choose between a window and full screen.
        ''' </summary>
        Public Shared Sub ChangeWindowMode(windowed As Integer)
        End Sub

        Public Shared Sub SetWindowText(text As String)
            Title = text
        End Sub

        ''' <summary>
        ''' This stub always gives 0 (success), whereas DxLib gives -1 when it cannot start.
        ''' </summary>
        Public Shared Function DxLib_Init() As Integer
            Win = New Window With {.Text = Title, .ClientSize = Screen.Size}
            Win.Show()
            Return 0
        End Function

        Public Shared Sub DxLib_End()
            If Win IsNot Nothing AndAlso Not WindowClosed Then Win.Close()
        End Sub

        ''' <summary>Shows the picture, handles the window's events, and gives -1 once it is closed.</summary>
        Public Shared Function ProcessMessage() As Integer
            If Win IsNot Nothing AndAlso Not WindowClosed Then
                Win.Refresh()
                Application.DoEvents()
            End If
            Return If(WindowClosed, -1, 0)
        End Function

        Public Shared Sub WaitTimer(ms As Integer)
            Dim watch = Stopwatch.StartNew()
            ProcessMessage()
            Do While watch.ElapsedMilliseconds < ms
                If Win IsNot Nothing Then Application.DoEvents()
                Threading.Thread.Sleep(1)
            Loop
        End Sub

        Public Shared Sub ClearDrawScreen()
            Canvas.Clear(Color.Black)
        End Sub

        Public Shared Function GetColor(r As Integer, g As Integer, b As Integer) As Integer
            Return Color.FromArgb(r, g, b).ToArgb()
        End Function

        ''' <summary>Text and boxes drawn from now on take param/255 opacity; the game draws no picture then.</summary>
        Public Shared Sub SetDrawBlendMode(mode As Integer, param As Integer)
            Alpha = If(mode = DX_BLENDMODE_ALPHA, param, 255)
        End Sub

        Private Shared Function Paint(colour As Integer) As Color
            Return Color.FromArgb(Alpha, Color.FromArgb(colour))
        End Function

        Public Shared Sub DrawBox(x1 As Integer, y1 As Integer, x2 As Integer, y2 As Integer, colour As Integer, fill As Integer)
            If fill <> [FALSE] Then
                Using brush As New SolidBrush(Paint(colour))
                    Canvas.FillRectangle(brush, x1, y1, x2 - x1, y2 - y1)
                End Using
            Else
                Using pen As New Pen(Paint(colour))
                    Canvas.DrawRectangle(pen, x1, y1, x2 - x1 - 1, y2 - y1 - 1)
                End Using
            End If
        End Sub

        ''' <summary>Loads a BMP; the path's "\" become this system's separator. -1 when it is missing.</summary>
        Public Shared Function LoadGraph(path As String) As Integer
            path = path.Replace("\"c, IO.Path.DirectorySeparatorChar)
            If Not File.Exists(path) Then Return -1
            Graphs.Add(New Bitmap(path))
            Return Graphs.Count - 1
        End Function

        Public Shared Sub DeleteGraph(handle As Integer)
            If handle < 0 Then Return
            Graphs(handle).Dispose()
            Graphs(handle) = Nothing
        End Sub

        ''' <summary>
        ''' trans is ignored here, so the picture is drawn opaque; with trans set, DxLib leaves its
        ''' transparent colour (black by default) undrawn.
        ''' </summary>
        Public Shared Sub DrawGraph(x As Integer, y As Integer, handle As Integer, trans As Integer)
            If handle >= 0 Then DrawExtendGraph(x, y, x + Graphs(handle).Width, y + Graphs(handle).Height, handle, trans)
        End Sub

        Public Shared Sub DrawExtendGraph(x1 As Integer, y1 As Integer, x2 As Integer, y2 As Integer, handle As Integer, trans As Integer)
            If handle >= 0 Then Canvas.DrawImage(Graphs(handle), x1, y1, x2 - x1, y2 - y1)
        End Sub

        ''' <summary>A font of size pixels; a name this system lacks gives its default font.</summary>
        Public Shared Function CreateFontToHandle(name As String, size As Integer, thick As Integer, Optional fontType As Integer = -1) As Integer
            Fonts.Add(New Font(name, size, GraphicsUnit.Pixel))
            Return Fonts.Count - 1
        End Function

        Public Shared Function GetFontSize() As Integer
            Return CInt(DefaultFont.Size)
        End Function

        ''' <summary>
        ''' length is ignored here and the whole text is measured, whereas DxLib measures only that
        ''' many characters of it.
        ''' </summary>
        Public Shared Function GetDrawStringWidthToHandle(text As String, length As Integer, font As Integer) As Integer
            Return CInt(Canvas.MeasureString(text, Fonts(font), PointF.Empty, Format).Width)
        End Function

        Public Shared Sub DrawString(x As Integer, y As Integer, text As String, colour As Integer)
            Write(x, y, text, colour, DefaultFont)
        End Sub

        Public Shared Sub DrawStringToHandle(x As Integer, y As Integer, text As String, colour As Integer, font As Integer)
            Write(x, y, text, colour, Fonts(font))
        End Sub

        ''' <summary>Each line break starts the next line size + 2 pixels lower.</summary>
        Private Shared Sub Write(x As Integer, y As Integer, text As String, colour As Integer, font As Font)
            Using brush As New SolidBrush(Paint(colour))
                For Each line In If(text, "").Split(ControlChars.Lf)
                    Canvas.DrawString(line.TrimEnd(ControlChars.Cr), font, brush, x, y, Format)
                    y += CInt(font.Size) + 2
                Next
            End Using
        End Sub

        Public Shared Function CheckHitKey(key As Integer) As Integer
            Return If(Held.Contains(CType(key, Keys)), 1, 0)
        End Function

        Public Shared Sub GetMousePoint(ByRef x As Integer, ByRef y As Integer)
            x = Mouse.X
            y = Mouse.Y
        End Sub

        Public Shared Function GetMouseInput() As Integer
            Return If(Pressed, 1, 0)
        End Function

        ''' <summary>
        ''' singleCharOnly and numCharOnly are ignored here, whereas DxLib uses them to limit which
        ''' characters the input accepts.
        ''' </summary>
        Public Shared Function MakeKeyInput(maxLength As Integer, cancelValid As Integer, singleCharOnly As Integer, numCharOnly As Integer) As Integer
            InputCount += 1
            Inputs(InputCount) = New KeyInput With {.MaxLength = maxLength, .CancelValid = cancelValid <> [FALSE]}
            Return InputCount
        End Function

        ''' <summary>The input takes the characters typed from now on, and is in progress again.</summary>
        Public Shared Sub SetActiveKeyInput(handle As Integer)
            Active = Inputs(handle)
            Active.Status = 0
        End Sub

        ''' <summary>0 while in progress, 1 when Enter finished it, 2 when Escape cancelled it.</summary>
        Public Shared Function CheckKeyInput(handle As Integer) As Integer
            Return Inputs(handle).Status
        End Function

        Public Shared Sub GetKeyInputString(text As StringBuilder, handle As Integer)
            text.Clear().Append(Inputs(handle).Text)
        End Sub

        Public Shared Sub DrawKeyInputString(x As Integer, y As Integer, handle As Integer)
            DrawString(x, y, Inputs(handle).Text.ToString(), GetColor(255, 255, 255))
        End Sub

        Public Shared Sub DeleteKeyInput(handle As Integer)
            If Inputs.ContainsKey(handle) AndAlso Active Is Inputs(handle) Then Active = Nothing
            Inputs.Remove(handle)
        End Sub

        Private Class KeyInput
            Public MaxLength, Status As Integer
            Public CancelValid As Boolean
            Public ReadOnly Text As New StringBuilder

            Public Sub Take(c As Char)
                If Status <> 0 Then Return
                Select Case c
                    Case ControlChars.Cr : Status = 1
                    Case ChrW(27) : If CancelValid Then Status = 2
                    Case ControlChars.Back : If Text.Length > 0 Then Text.Length -= 1
                    Case Else : If Not Char.IsControl(c) AndAlso Text.Length < MaxLength Then Text.Append(c)
                End Select
            End Sub
        End Class

        ''' <summary>The window: shows the picture and records keys, mouse and typed characters.</summary>
        Private Class Window
            Inherits Form

            Public Sub New()
                DoubleBuffered = True
                FormBorderStyle = Windows.Forms.FormBorderStyle.FixedSingle
                MaximizeBox = False
            End Sub

            Protected Overrides Function IsInputKey(keyData As Keys) As Boolean
                Return True
            End Function

            Protected Overrides Sub OnPaint(e As PaintEventArgs)
                e.Graphics.DrawImageUnscaled(Screen, 0, 0)
            End Sub

            Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
                Held.Add(e.KeyCode)
            End Sub

            Protected Overrides Sub OnKeyUp(e As KeyEventArgs)
                Held.Remove(e.KeyCode)
            End Sub

            Protected Overrides Sub OnKeyPress(e As KeyPressEventArgs)
                If Active IsNot Nothing Then Active.Take(e.KeyChar)
            End Sub

            Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
                Mouse = e.Location
            End Sub

            Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
                If e.Button = MouseButtons.Left Then Pressed = True
            End Sub

            Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
                If e.Button = MouseButtons.Left Then Pressed = False
            End Sub

            Protected Overrides Sub OnDeactivate(e As EventArgs)
                Held.Clear()
                Pressed = False
            End Sub

            Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
                WindowClosed = True
            End Sub
        End Class
    End Class
End Namespace
