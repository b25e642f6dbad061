''' <summary>
''' The host: shows the base screen and at most one popup over it (centred), hands mouse, keys, typed
''' text and timer ticks to the top window in window coordinates, draws tooltips, and carries out the
''' commands the windows return.
''' </summary>
Public Class MainForm
    Inherits Form
    Public game As GameClass
    Public BaseWindow As BaseWindowClass
    Public Popup As WindowClass
    Public PopupX, PopupY As Integer
    Private MouseX, MouseY As Integer
    Private WithEvents Ticker As New Timer With {.Interval = 50}

    Public Sub New(ByVal tGame As GameClass)
        game = tGame
        Text = "Strategy"
        ClientSize = New Size(800, 600)
        DoubleBuffered = True
        BaseWindow = New BaseWindowClass(game)
        Ticker.Start()
    End Sub

    ''' <summary>The window that gets the input: the popup if one is open, else the base screen.</summary>
    Private Function TopWindow() As WindowClass
        Return If(IsNothing(Popup), BaseWindow, Popup)
    End Function

    Private Function OffsetX() As Integer
        Return If(IsNothing(Popup), 0, PopupX)
    End Function

    Private Function OffsetY() As Integer
        Return If(IsNothing(Popup), 0, PopupY)
    End Function

    Public Sub MouseClickAt(ByVal x As Integer, ByVal y As Integer, ByVal button As Integer)
        ' Text typed before the click reaches the field that was selected when it was typed.
        Tick()
        Process(TopWindow().HandleMouseClick(x - OffsetX(), y - OffsetY(), button))
    End Sub

    Public Sub MouseMoveTo(ByVal x As Integer, ByVal y As Integer)
        MouseX = x : MouseY = y
        game.EditObj.TipButton = False
        TopWindow().HandleToolTip(x - OffsetX(), y - OffsetY())
        TopWindow().HandleMouseMove(x - OffsetX(), y - OffsetY())
        TopWindow().DrawFlaggedParts()
        Invalidate()
    End Sub

    Public Sub KeyDownNr(ByVal keyNr As Integer)
        Process(TopWindow().HandleKeyPress(keyNr))
    End Sub

    ''' <summary>Typed characters go to the text buffer the windows read on their timer; control characters other than backspace are dropped.</summary>
    Public Sub TypeChar(ByVal c As Char)
        If AscW(c) >= 32 OrElse c = ChrW(8) Then game.EditObj.TextInputString &= c
    End Sub

    Public Sub Tick()
        Process(TopWindow().HandleTimer())
    End Sub

    Public Sub OpenPopup(ByVal window As WindowClass)
        BaseWindow.HandleMouseMove(-1, -1)
        BaseWindow.DrawFlaggedParts()
        Popup = window
        PopupX = (ClientSize.Width - window.OwnBitmap.Width) \ 2
        PopupY = (ClientSize.Height - window.OwnBitmap.Height) \ 2
        Popup.DrawFlaggedParts()
    End Sub

    Public Sub ClosePopup()
        If IsNothing(Popup) Then Return
        Popup.NewBackGroundAndClearAll(1, 1, -1)
        Popup = Nothing
        game.EditObj.TipButton = False
    End Sub

    ''' <summary>Carries out a window's commands in order, then redraws what changed.</summary>
    Public Sub Process(ByVal result As WindowReturnClass)
        For i As Integer = 0 To result.CommandType.Count - 1
            Select Case result.CommandType(i)
                Case 6
                    ClosePopup()
                Case 5
                    If result.CommandData(i) = BaseWindowClass.RegisterPopupNr Then OpenPopup(New RegisterPopup(game))
                    If result.CommandData(i) = 14 Then
                        ' Popup 14 (the PBEM++ login screen) is not part of this program: back to the
                        ' base screen, carrying out a pending register request once.
                        ClosePopup()
                        If game.EditObj.ServerCommand = ServerCommandType.Register Then
                            game.EditObj.ServerCommand = ServerCommandType.None
                            BaseWindow.AddMessage(PbemServer.Register(game.AppPath, game.EditObj.PbemUserName, game.EditObj.PbemPassword, game.EditObj.PbemSerial, game.EditObj.PbemEmail))
                        End If
                    End If
                Case BaseWindowClass.AttackCommand
                    RunAndShow(Function() CombatClass.AttackHex(game, game.SelectX, game.SelectY))
                Case BaseWindowClass.EndTurnCommand
                    RunAndShow(Function() game.DC2AIObj.EndTurn())
            End Select
        Next
        If result.Flag Then TopWindow().DrawFlaggedParts()
        Invalidate()
    End Sub

    ''' <summary>Runs a game action and shows its text (or its error) on the base screen, which then shows the new state.</summary>
    Private Sub RunAndShow(ByVal action As Func(Of String))
        Dim text As String
        Try
            text = action()
        Catch ex As Exception
            text = "Error: " & ex.Message
        End Try
        BaseWindow.AddMessage(text)
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        DrawSimple(e.Graphics, BaseWindow.OwnBitmap, 0, 0)
        If Not IsNothing(Popup) Then DrawSimple(e.Graphics, Popup.OwnBitmap, PopupX, PopupY)
        If game.EditObj.TipButton Then
            Dim w As Integer = 320, h As Integer = 70
            Dim x As Integer = Math.Min(MouseX + 16, ClientSize.Width - w), y As Integer = Math.Min(MouseY + 16, ClientSize.Height - h)
            Using tip As New Bitmap(w, h)
                Dim g As Graphics = Graphics.FromImage(tip)
                DrawMessFrame(tip, g, 0, 0, w, h, -1)
                DrawTextColouredMarc(g, game.EditObj.TipTitle, game.MarcFont3, 8, 6, Color.Gold, False)
                g.DrawString(game.EditObj.TipText, game.MarcFont3, Brushes.White, New RectangleF(8, 24, w - 16, h - 28))
                g.Dispose()
                DrawSimple(e.Graphics, tip, x, y)
            End Using
        End If
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        MouseClickAt(e.X, e.Y, If(e.Button = MouseButtons.Right, 2, 1))
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        MouseMoveTo(e.X, e.Y)
    End Sub

    Protected Overrides Sub OnMouseWheel(ByVal e As MouseEventArgs)
        If IsNothing(Popup) Then BaseWindow.ScrollMessages(-3 * Math.Sign(e.Delta)) : Invalidate()
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
        MouseMoveTo(-1, -1)
    End Sub

    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        KeyDownNr(e.KeyValue)
    End Sub

    Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
        TypeChar(e.KeyChar)
    End Sub

    Private Sub Ticker_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Ticker.Tick
        Tick()
    End Sub
End Class
