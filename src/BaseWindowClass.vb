''' <summary>
''' The base screen: the regime on turn, turn and round; a small map of map 0 where a click selects a
''' hex (game.SelectX/SelectY); the round buttons Register, Attack and End Turn; and a message area
''' for the texts the host shows. Button clicks come back to the host as commands.
''' </summary>
Public Class BaseWindowClass
    Inherits WindowClass
    Public Const RegisterPopupNr As Integer = 13
    Public Const AttackCommand As Integer = 10
    Public Const EndTurnCommand As Integer = 11
    ''' <summary>
    ''' MapX and MapY are the map's top-left corner and MessageY the top of the message area; 7
    ''' lines of 16 pixels take 112 pixels, which fits the 115-pixel black box DrawScreen fills for
    ''' messages.
    ''' </summary>
    Public Const MapX As Integer = 20, MapY As Integer = 50, MessageY As Integer = 470, MessageLines As Integer = 7
    Public Messages As New List(Of String)
    ''' <summary>First message line shown: the start of the newest text; the mouse wheel moves it.</summary>
    Public MessageTop As Integer
    ''' <summary>
    ''' These hold the ids AddSubPart returns; HandleMouseClick matches a clicked slot's SubPartID
    ''' against them to choose the command.
    ''' </summary>
    Public RegisterId, AttackId, EndTurnId As Integer
    ''' <summary>
    ''' Indexed by button row. HandleToolTip indexes it by slot instead, which lines up only while
    ''' the three buttons are the first subparts added, in row order.
    ''' </summary>
    Private Shared Captions As String() = {"Register", "Attack", "End Turn"}
    ''' <summary>
    ''' Regime numbers wrap around this table, so regime 7 takes index 7 Mod 6 = 1 and shares a
    ''' colour with regime 1.
    ''' </summary>
    Private Shared RegimeColours As Color() = {Color.FromArgb(180, 60, 50), Color.FromArgb(60, 140, 60), Color.FromArgb(200, 160, 40), Color.FromArgb(140, 80, 170), Color.FromArgb(60, 150, 160), Color.FromArgb(170, 110, 60)}

    Public Sub New(ByVal tGame As GameClass)
        MyBase.New(tGame, 800, 600, 0, -1, False, 0, False, "", True, Nothing, -1, -1, False)
        ' Drawing the screen first puts the background into OwnBitmap and BackBitmap before the
        ' buttons are created on OwnBitmap.
        DrawScreen()
        RegisterId = AddButton("Open the PBEM++ registration.", 0, Color.FromArgb(50, 110, 190), Color.FromArgb(120, 180, 255))
        AttackId = AddButton("Attack the selected hex.", 1, Color.FromArgb(180, 50, 40), Color.FromArgb(250, 120, 90))
        EndTurnId = AddButton("End your turn: the other regimes move, then the next turn starts.", 2, Color.FromArgb(50, 150, 70), Color.FromArgb(120, 220, 130))
        DrawFlaggedParts()
    End Sub

    ''' <summary>Round button number row (its slot is row too); DrawScreen writes its caption below it.</summary>
    Private Function AddButton(ByVal descript As String, ByVal row As Integer, ByVal colour As Color, ByVal highlight As Color) As Integer
        ' The rows sit at y 60, 160 and 260, each 64 pixels high and starting at x 660, so the
        ' caption DrawScreen writes at y 128 + row * 100 lies just below each button.
        Return AddSubPart(New CircleButtonPartClass(row, New Rectangle(0, 0, 32, 32), New Rectangle(0, 0, 64, 64), colour, highlight, descript, OwnBitmap, 660, 60 + row * 100), 660, 60 + row * 100, 64, 64, 1)
    End Function

    ''' <summary>Size of a map cell: the map (odd columns half a cell lower) fits into 600 x 400.</summary>
    Private Function CellSize() As Integer
        With game.Data.MapObj(0)
            ' Width needs (MapWidth + 1) * cell <= 600. Height needs (MapHeight + 1.5) * cell <=
            ' 400, which gives cell <= 800 / (2 * MapHeight + 3). Example: width 19 and height 14
            ' give Min(40, 30, 25) = 25.
            Return Math.Min(40, Math.Min(600 \ (.MapWidth + 1), 800 \ (2 * .MapHeight + 3)))
        End With
    End Function

    ''' <summary>Redraws status, map, captions and messages from the current game data, then all parts.</summary>
    Public Sub DrawScreen()
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        Dim cell As Integer = CellSize()
        DrawMessFrame(OwnBitmap, g, 0, 0, 800, 600, -1)
        With game.Data
            DrawTextColouredMarc(g, "Regime on turn: " & .RegimeObj(.Turn).Name & "     Turn: " & .Turn & "     Round: " & .Round, game.MarcFont1, MapX, 14, Color.White, False)
            For x As Integer = 0 To .MapObj(0).MapWidth
                For y As Integer = 0 To .MapObj(0).MapHeight
                    Dim hex As HexClass = .MapObj(0).HexObj(x, y)
                    ' Odd columns move down half a cell: with cell 25, column 3 starts 12 pixels
                    ' lower than column 2.
                    Dim rect As New Rectangle(MapX + x * cell, MapY + y * cell + (x Mod 2) * cell \ 2, cell, cell)
                    Dim colour As Color = Color.FromArgb(150, 140, 110)
                    If .LandscapeTypeObj(hex.LandscapeType).IsSea Then
                        colour = Color.FromArgb(40, 70, 140)
                    ElseIf hex.Regime > -1 Then
                        colour = RegimeColours(hex.Regime Mod RegimeColours.Length)
                    End If
                    Using brush As New SolidBrush(colour)
                        g.FillRectangle(brush, rect)
                    End Using
                    g.DrawRectangle(Pens.Black, rect)
                    ' UnitCounter is the last index, so the number drawn is the count of units in
                    ' the hex.
                    If hex.UnitCounter > -1 Then DrawTextColouredMarc(g, CStr(hex.UnitCounter + 1), game.MarcFont3, rect.X + 3, rect.Y + 2, Color.White, True)
                    If x = game.SelectX And y = game.SelectY Then
                        Using pen As New Pen(Color.Yellow, 3)
                            g.DrawRectangle(pen, rect.X + 2, rect.Y + 2, cell - 4, cell - 4)
                        End Using
                    End If
                Next
            Next
            For r As Integer = 0 To .RegimeCounter
                Using brush As New SolidBrush(RegimeColours(r Mod RegimeColours.Length))
                    g.FillRectangle(brush, 640, 370 + r * 17, 12, 12)
                End Using
                DrawTextColouredMarc(g, .RegimeObj(r).Name, game.MarcFont3, 658, 368 + r * 17, Color.White, False)
            Next
        End With
        For row As Integer = 0 To 2
            ' Each caption is centred on x 692, the horizontal middle of its button (660 + 32).
            DrawTextColouredMarc(g, Captions(row), game.MarcFont4, 692 - CInt(g.MeasureString(Captions(row), game.MarcFont4).Width / 2), 128 + row * 100, Color.White, False)
        Next
        g.FillRectangle(Brushes.Black, MapX, MessageY, 760, 115)
        ' At most MessageLines texts are drawn from MessageTop; the Math.Min keeps the loop from
        ' running past the end of the list.
        For i As Integer = MessageTop To Math.Min(Messages.Count, MessageTop + MessageLines) - 1
            DrawTextColouredMarc(g, Messages(i), game.MarcFont3, MapX + 6, MessageY + 4 + (i - MessageTop) * 16, Color.White, False)
        Next
        g.Dispose()
        If Not IsNothing(BackBitmap) Then BackBitmap.Dispose()
        ' BackBitmap keeps the freshly drawn background. Every part is then flagged, so
        ' DrawFlaggedParts redraws each one on top.
        BackBitmap = OwnBitmap.Clone
        For i As Integer = 0 To SubPartCounter
            SubPartFlag(i) = True
        Next
        DrawFlaggedParts()
    End Sub

    ''' <summary>Adds a text to the message area, line by line, long lines wrapped.</summary>
    Public Sub AddMessage(ByVal text As String)
        ' The view jumps to the first line of the new text, so its start is what shows.
        MessageTop = Messages.Count
        ' Carriage returns are dropped and the text is split at line feeds. The loop runs at least
        ' once, so a blank line still becomes an empty message. A 250-character line becomes
        ' pieces of 100, 100 and 50.
        For Each line As String In text.Replace(vbCr, "").Split(vbLf(0))
            Do
                Messages.Add(Left(line, 100))
                line = Mid(line, 101)
            Loop While line <> ""
        Next
        DrawScreen()
    End Sub

    ''' <summary>Scrolls the message area by lines (negative = up).</summary>
    Public Sub ScrollMessages(ByVal lines As Integer)
        ' The result is clamped between 0 and the last message. With no messages, Min gives -1 and
        ' Max raises it to 0.
        MessageTop = Math.Max(0, Math.Min(Messages.Count - 1, MessageTop + lines))
        DrawScreen()
    End Sub

    Public Overrides Sub HandleToolTip(ByVal x As Integer, ByVal y As Integer)
        ' SlotAt gives -1 when the point is on no button, and then no tip is set.
        Dim slot As Integer = SlotAt(x, y)
        If slot = -1 Then Return
        game.EditObj.TipButton = True
        game.EditObj.TipTitle = Captions(slot)
        game.EditObj.TipText = SubPartList(slot).Descript
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim retval As New WindowReturnClass
        Dim slot As Integer = SlotAt(x, y)
        Dim cell As Integer = CellSize()
        If slot > -1 Then
            If SubPartID(slot) = RegisterId Then retval.AddCommand(5, RegisterPopupNr)
            If SubPartID(slot) = AttackId Then retval.AddCommand(AttackCommand, 0)
            If SubPartID(slot) = EndTurnId Then retval.AddCommand(EndTurnCommand, 0)
            retval.SetFlag(True)
        ElseIf x >= MapX Then
            Dim hx As Integer = (x - MapX) \ cell
            If hx <= game.Data.MapObj(0).MapWidth AndAlso y >= MapY + (hx Mod 2) * cell \ 2 Then
                ' Example with cell 25: a click 30 pixels below MapY in column 3 gives (30 - 12) \
                ' 25 = 0. In column 2 the same click gives 30 \ 25 = 1.
                Dim hy As Integer = (y - MapY - (hx Mod 2) * cell \ 2) \ cell
                If hy <= game.Data.MapObj(0).MapHeight Then
                    game.SelectX = hx
                    game.SelectY = hy
                    DrawScreen()
                    retval.SetFlag(True)
                End If
            End If
        End If
        Return retval
    End Function
End Class
